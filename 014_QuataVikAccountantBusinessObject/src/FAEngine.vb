Imports System.Data.SqlClient
Imports QuataVik.Core

''' <summary>
''' Reads and writes the fixed-asset operation data of one document through stored procedures on
''' BOS.Connection. The constructor loads the document's operations into FAOperList. Then, depending
''' on whether the document is posted or a draft and on its type, it loads the move, calc and
''' amortisation lines into the other three lists. Each Add, Update and Delete method runs one
''' procedure repeatedly over a list of rows, keeping a single parameter set and changing only the
''' values between calls.
''' </summary>
Public Class FAEngine

#Region "Nested Classes"

#Region "FA Operation Row"

    ''' <summary>
    ''' One FA operation of a document, carrying its date, code, departments and responsible
    ''' employees. OpID -1 means the row has not been stored yet; AddFAOperationRow or Load
    ''' fills it.
    ''' </summary>
    Public Class FAOperationRow
        Inherits DocumentGridRow

        Public Property [Date] As Date
        ''' <summary>
        ''' Filled from fOP by Load. It starts as an empty string rather than Nothing, so a
        ''' parameter built from an untouched row still gets a string.
        ''' </summary>
        Public Property Op As String
        ''' <summary>
        ''' Department codes, sent as NChar(3) by the operation insert and update and read back from
        ''' fDEPARTOUT and fDEPARTIN.
        ''' </summary>
        Public Property DepartmentOut As String
        Public Property DepartmentIn As String
        Public Property EmplIDRespOut As Integer
        Public Property EmplIDRespIn As Integer
        Public Property OpID As Long
        ''' <summary>
        ''' Byte matches the TinyInt column that Load reads with GetByte, so stored values run from
        ''' 0 to 255.
        ''' </summary>
        Public Property OpIndex As Byte

        ''' <summary>
        ''' All string fields start empty and the employee and ID fields start at -1, so no property
        ''' of a freshly built row holds Nothing when it is passed to a write method.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Me.Op = ""
            Me.DepartmentOut = ""
            Me.DepartmentIn = ""
            ' -1 in the employee and ID fields marks "not set". These values are sent as they
            ' are if never assigned.
            Me.EmplIDRespOut = -1
            Me.EmplIDRespIn = -1
            Me.OpID = -1
            Me.OpIndex = 0
        End Sub
    End Class
#End Region

#Region "FA AMT Row"

    ''' <summary>
    ''' One amortisation line per asset and operation, holding expense accounts and depreciation
    ''' sums for the financial, tax and deferred-income tracks.
    ''' </summary>
    Public Class FAAMTRow
        Inherits DocumentGridRow

        ''' <summary>
        ''' Filled from fOPID in both the posted and the draft AMT loads. AddFAAMTRow and
        ''' UpdateFAAMTRow send each row's own value, so one list may hold rows of different
        ''' operations.
        ''' </summary>
        Public Property OpID As Long
        Public Property InvNumID As Int32
        ''' <summary>
        ''' Code and caption are filled only by Load. No write method of FAEngine sends them.
        ''' </summary>
        Public Property InvNumCode As String
        Public Property InvNumCaption As String
        ''' <summary>
        ''' Load reads the stored number. AddFAAMTRow does not send this field and sends its own
        ''' grouped count instead.
        ''' </summary>
        Public Property RowNum As Int32
        Public Property Department As String
        Public Property EmplIDResp As Integer
        ''' <summary>
        ''' Sent as a Bit. Draft AMT rows from Load leave it False, because the draft result has no
        ''' such column.
        ''' </summary>
        Public Property IsOpAMT As Boolean
        Public Property ExpSyntAccount As String
        Public Property DefIncExpSyntAccount As String
        ''' <summary>
        ''' The three sums are read with GetDecimal in the posted load and sent as Money parameters
        ''' by AddFAAMTRow and UpdateFAAMTRow. The draft AMT load leaves them at 0.
        ''' </summary>
        Public Property FinDepSum As Decimal
        Public Property TaxDepSum As Decimal
        Public Property DefIncDepSum As Decimal

        ''' <summary>
        ''' Same defaults as the other row classes: -1 for IDs, RowNum and employee, empty strings
        ''' for text, False for the flag and 0 for each sum.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Me.OpID = -1
            Me.InvNumID = -1
            Me.InvNumCode = ""
            Me.InvNumCaption = ""
            Me.RowNum = -1
            Me.Department = ""
            Me.EmplIDResp = -1
            Me.IsOpAMT = False
            Me.ExpSyntAccount = ""
            Me.DefIncExpSyntAccount = ""
            Me.FinDepSum = 0
            Me.TaxDepSum = 0
            Me.DefIncDepSum = 0
        End Sub
    End Class
#End Region

#Region "FA Calc Row"

    ''' <summary>
    ''' One depreciation-calculation line per asset, with balance, liquidation value, useful
    ''' life and depreciation flag for each track. The New*DepSum fields are used only by the
    ''' 5Docs draft rows.
    ''' </summary>
    Public Class FACalcRow
        Inherits DocumentGridRow

        ''' <summary>
        ''' Set from fOPID by every calc load path and sent per row by AddFACalcRow. The draft calc
        ''' inserts take the OpID as a separate argument instead.
        ''' </summary>
        Public Property OpID As Long
        Public Property InvNumID As Int32
        Public Property InvNumCode As String
        Public Property InvNumCaption As String
        ''' <summary>
        ''' Load keeps the stored value for posted and StartDate draft rows and sets 0 for the 5Docs
        ''' row. AddFACalcRow and AddFADraftCalcRow compute their own RowNum and do not send this
        ''' field.
        ''' </summary>
        Public Property RowNum As Int32
        ''' <summary>
        ''' True from the constructor. Only the posted calc load replaces it with the stored value,
        ''' and only AddFACalcRow sends it.
        ''' </summary>
        Public Property FinIsDataChanged As Boolean
        ''' <summary>
        ''' Useful life is Int16 to match the SmallInt parameters used on save.
        ''' </summary>
        Public Property FinUslLife As Int16
        ''' <summary>
        ''' For posted rows this is the stored balance. For the 5Docs draft row Load fills it from
        ''' fFINNEWBALSUM, so its meaning depends on which load produced the row.
        ''' </summary>
        Public Property FinBalSum As Decimal
        ''' <summary>
        ''' Liquidation sum sent as Money. The posted, StartDate draft and 5Docs loads all fill it.
        ''' </summary>
        Public Property FinLiqSum As Decimal
        ''' <summary>
        ''' Sent as a Bit by every calc insert: AddFACalcRow, AddFADraftCalcRow and
        ''' AddFADraftREC_RVL_PRT_PUR_PPPRow.
        ''' </summary>
        Public Property FinIsDepreciate As Boolean
        Public Property TaxIsDataChanged As Boolean
        Public Property TaxUslLife As Int16
        Public Property TaxBalSum As Decimal
        Public Property TaxLiqSum As Decimal
        Public Property TaxIsDepreciate As Boolean
        ''' <summary>
        ''' The DefInc track has flag, useful life and balance fields but no liquidation sum, unlike
        ''' the Fin and Tax tracks.
        ''' </summary>
        Public Property DefIncIsDataChanged As Boolean
        Public Property DefIncUslLife As Int16
        Public Property DefIncBalSum As Decimal
        Public Property DefIncIsDepreciate As Boolean

        Public Property FinNewDepSum As Decimal
        Public Property TaxNewDepSum As Decimal
        Public Property DefIncNewDepSum As Decimal

        ''' <summary>
        ''' The IsDataChanged flags start True, numbers start at 0, and IDs and RowNum start at -1.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Me.OpID = -1
            Me.InvNumID = -1
            Me.InvNumCode = ""
            Me.InvNumCaption = ""
            Me.RowNum = -1
            Me.FinIsDataChanged = True
            Me.FinUslLife = 0
            Me.FinBalSum = 0
            Me.FinLiqSum = 0
            Me.FinIsDepreciate = False
            Me.TaxIsDataChanged = True
            Me.TaxUslLife = 0
            Me.TaxBalSum = 0
            Me.TaxLiqSum = 0
            Me.TaxIsDepreciate = False
            Me.DefIncIsDataChanged = True
            Me.DefIncUslLife = 0
            Me.DefIncBalSum = 0
            Me.DefIncIsDepreciate = False

            Me.FinNewDepSum = 0
            Me.TaxNewDepSum = 0
            Me.DefIncNewDepSum = 0
            ' This second assignment replaces the True set above. A new row therefore starts with
            ' DefIncIsDataChanged False while the Fin and Tax flags stay True, and AddFACalcRow
            ' sends that False for any row the posted load did not fill.
            Me.DefIncIsDataChanged = False
        End Sub
    End Class
#End Region

#End Region

#Region "Fields"

    ''' <summary>
    ''' All database calls go through BOS.Connection. The connection's state and any transaction
    ''' are set up by BOS, not here.
    ''' </summary>
    Protected BOS As BusinessObjectsServer
    ''' <summary>
    ''' These lists are filled by Load and read by DeleteTrans for OpIDs. Other members take
    ''' their rows as arguments instead.
    ''' </summary>
    Protected Friend FAOperList As List(Of FAOperationRow)
    ''' <summary>
    ''' Holds move specification rows built with BaseDocument. The posted load fills it for every
    ''' operation, and the general draft branch fills it for the first operation only.
    ''' </summary>
    Protected Friend FAMoveList As List(Of FAMOV_Movement.FAMoveSpecificationRow)
    ''' <summary>
    ''' Holds calc rows from the posted load, the StartDate draft load, or the single 5Docs row.
    ''' </summary>
    Protected Friend FACalcList As List(Of FACalcRow)
    ''' <summary>
    ''' Holds AMT rows from the posted load or the amortisation draft load.
    ''' </summary>
    Protected Friend FAAMTList As List(Of FAAMTRow)

    ''' <summary>
    ''' Exposed through the private BaseDocument property. Methods here read the document through
    ''' either name, and it is assigned only in the constructor.
    ''' </summary>
    Private mBaseDocument As Document
    ''' <summary>
    ''' Taken from BaseDocument.DocType in the constructor. Load, both UpdateFARest methods and
    ''' DeleteTrans branch on this field rather than asking the document again.
    ''' </summary>
    Private mDocType As DocumentType

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Initialize has to run before Load, because Load appends to the lists. Documents not yet
    ''' stored get empty lists.
    ''' </summary>
    Protected Friend Sub New(ByVal BOS As BusinessObjectsServer, ByVal BaseDocument As Document)
        ' BOS must be set before Load runs, because Load reads BOS.Connection,
        ' BOS.ReportQueryTimeout and BOS.CS.
        Me.BOS = BOS
        mBaseDocument = BaseDocument
        ' mDocType is set before Load, because Load picks its draft branch from it.
        mDocType = BaseDocument.DocType
        Initialize()
        ' Nothing is read for an unsaved document. Its lists stay empty until the caller fills
        ' them.
        If BaseDocument.StoredInDb Then
            ' The ISN is the only key Load needs: operations are found by it, and all lines are
            ' found by the OpIDs of those operations.
            Load(BaseDocument.ISN)
        End If
    End Sub

    ''' <summary>
    ''' Replaces all four lists with new empty ones. It is called only from the constructor.
    ''' </summary>
    Private Sub Initialize()
        FAOperList = New List(Of FAOperationRow)
        FAMoveList = New List(Of FAMOV_Movement.FAMoveSpecificationRow)
        FACalcList = New List(Of FACalcRow)
        FAAMTList = New List(Of FAAMTRow)
    End Sub
#End Region

#Region "Properties"

    ''' <summary>
    ''' Read-only access to mBaseDocument. Load, the UpdateFARest methods and DeleteTrans use it to
    ''' test StoredInDb and IsDraftOrDeleted.
    ''' </summary>
    Private ReadOnly Property BaseDocument As Document
        Get
            Return mBaseDocument
        End Get
    End Property
#End Region

#Region "Methods"

    ''' <summary>
    ''' Fills the four lists from the database for the given document ISN. It only appends, so
    ''' the lists must be empty beforehand, as the constructor ensures.
    ''' </summary>
    Private Sub Load(ByVal mBaseDocISN As Guid)
        ' One command serves every query in Load. Its parameters and CommandText are replaced
        ' between procedures, and it is disposed when Load ends on any path, including the early
        ' exit.
        Using com As New System.Data.SqlClient.SqlCommand
            With com
                ' BOS.Connection is used as it is. Load never opens or closes it, so the
                ' connection must already be open.
                .Connection = BOS.Connection
                ' Only Load uses ReportQueryTimeout. Every write here uses the command's
                ' default timeout.
                .CommandTimeout = BOS.ReportQueryTimeout
                .CommandType = System.Data.CommandType.StoredProcedure
                ' @ISN is the only parameter of the operation query. Every branch below clears it
                ' before adding its own @OpID.
                .Parameters.Add("@ISN", System.Data.SqlDbType.UniqueIdentifier).Value = mBaseDocISN
                .CommandText = "asp_LoadFAOperation"
                ' Ordinals are looked up once per result set and reused for every row, so there is
                ' no name lookup per field.
                Dim fDATE As Integer
                Dim fOP As Integer
                Dim fOPID As Integer
                Dim fOPINDEX As Integer
                Dim fDEPARTOUT As Integer
                Dim fDEPARTIN As Integer
                Dim fEMPLIDRESPOUT As Integer
                Dim fEMPLIDRESPIN As Integer
                Dim mNoData As Boolean = False
                Using reader = .ExecuteReader()
                    With reader
                        ' GetOrdinal throws IndexOutOfRangeException if the procedure returns no
                        ' column with this name. The column names are therefore part of the
                        ' contract with each load procedure.
                        fDATE = .GetOrdinal("fDATE")
                        fOP = .GetOrdinal("fOP")
                        fOPID = .GetOrdinal("fOPID")
                        fOPINDEX = .GetOrdinal("fOPINDEX")
                        fDEPARTOUT = .GetOrdinal("fDEPARTOUT")
                        fDEPARTIN = .GetOrdinal("fDEPARTIN")
                        fEMPLIDRESPOUT = .GetOrdinal("fEMPLIDRESPOUT")
                        fEMPLIDRESPIN = .GetOrdinal("fEMPLIDRESPIN")
                        ' HasRows must be taken before the read loop, because the result is
                        ' used after the reader is disposed.
                        mNoData = .HasRows()
                        ' Each result row becomes one FAOperationRow, appended in the order the
                        ' procedure returns them. That order decides which operation is
                        ' FAOperList(0) for the draft branches.
                        While .Read()
                            Dim faOper As New FAOperationRow
                            ' The Get* reader methods throw on NULL, so every column returned
                            ' by these procedures must be non-null.
                            faOper.Date = .GetDateTime(fDATE)
                            faOper.Op = .GetString(fOP)
                            ' The typed getters do no conversion, so fOPID must come back as
                            ' bigint and fOPINDEX as tinyint, or an InvalidCastException is
                            ' thrown.
                            faOper.OpID = .GetInt64(fOPID)
                            faOper.OpIndex = .GetByte(fOPINDEX)
                            faOper.DepartmentOut = .GetString(fDEPARTOUT)
                            faOper.DepartmentIn = .GetString(fDEPARTIN)
                            faOper.EmplIDRespOut = .GetInt32(fEMPLIDRESPOUT)
                            faOper.EmplIDRespIn = .GetInt32(fEMPLIDRESPIN)
                            FAOperList.Add(faOper)
                        End While
                    End With
                End Using

                ' mNoData holds HasRows, so this exits when the operation query returned no
                ' rows. Everything below can therefore read FAOperList(0) without an index
                ' check, and the line lists stay empty for such a document.
                If mNoData = False Then
                    Exit Sub
                End If

                ' These ordinals are shared by all the line queries below. Each branch looks up
                ' again every ordinal it reads, so no value from an earlier result set is relied
                ' on.
                Dim FInvNumID As Integer
                Dim FROWNUM As Integer
                Dim FINVNUMCODE As Integer
                Dim FINVNUMCAPTION As Integer
                Dim fDEPART As Integer
                Dim fEMPLIDRESP As Integer
                Dim fBALACC As Integer
                Dim fDEPACC As Integer
                Dim fEXPACC As Integer
                Dim fDEFINCBALACC As Integer
                Dim fDEFINCDEPACC As Integer
                Dim fDEFINCEXPACC As Integer
                Dim fISOPAMT As Integer

                Dim fFINISDATACHANGED As Integer
                Dim fFINBALSUM As Integer
                Dim fFINISDEPRECIATE As Integer
                Dim fFINLIQSUM As Integer
                Dim fFINUSEFULLIFE As Integer

                Dim fTAXISDATACHANGED As Integer
                Dim fTAXBALSUM As Integer
                Dim fTAXISDEPRECIATE As Integer
                Dim fTAXLIQSUM As Integer
                Dim fTAXUSEFULLIFE As Integer

                Dim fDEFINCISDATACHANGED As Integer
                Dim fDEFINCBALSUM As Integer
                Dim fDEFINCISDEPRECIATE As Integer
                Dim fDEFINCUSEFULLIFE As Integer

                Dim fFINDEPSUM As Integer
                Dim fTAXDEPSUM As Integer
                Dim fDEFINCDEPSUM As Integer

                ' Posted documents keep lines per operation in separate tables. Drafts use the
                ' asp_LoadFADraft* procedures and key everything by the first operation.
                If BaseDocument.IsDraftOrDeleted = False Then
                    ' The command is reused, so old parameters must be cleared before
                    ' switching procedures, or they would be sent to the new one.
                    .Parameters.Clear()

                    ' Posted lines load in three passes over FAOperList: move lines first, then
                    ' AMT lines, then calc lines.
                    .CommandText = "asp_LoadFAMoveList"
                    ' @OpID is added once without a value and set inside the loop for each
                    ' operation.
                    .Parameters.Add("@OpID", System.Data.SqlDbType.BigInt)
                    ' One query runs per operation, and the results are appended, so the list
                    ' holds lines of all operations in operation order. Move rows do not
                    ' record which operation they came from.
                    For Each faOper As FAOperationRow In FAOperList
                        .Parameters("@OpID").Value = faOper.OpID
                        ' Each reader is disposed before the next ExecuteReader on the same
                        ' command and connection. Keeping one open would block the next call
                        ' on a connection without multiple active result sets.
                        Using reader3 = .ExecuteReader()
                            With reader3
                                ' Ordinals are read again for each result set, so a change in
                                ' column order between procedures does not matter.
                                fOPID = .GetOrdinal("fOPID")
                                FInvNumID = .GetOrdinal("fINVNUMID")
                                FROWNUM = .GetOrdinal("fROWNUM")
                                FINVNUMCODE = .GetOrdinal("fINVNUMCODE")
                                FINVNUMCAPTION = .GetOrdinal("fINVNUMCAPTION")
                                fBALACC = .GetOrdinal("fBALACC")
                                fDEPACC = .GetOrdinal("fDEPACC")
                                fEXPACC = .GetOrdinal("fEXPACC")
                                fDEFINCBALACC = .GetOrdinal("fDEFINCBALACC")
                                fDEFINCDEPACC = .GetOrdinal("fDEFINCDEPACC")
                                fDEFINCEXPACC = .GetOrdinal("fDEFINCEXPACC")
                                While .Read()
                                    Dim FixAssetRow As FAMOV_Movement.FAMoveSpecificationRow
                                    ' Move rows are the movement document's specification type and
                                    ' are tied to BaseDocument through their constructor.
                                    FixAssetRow = New FAMOV_Movement.FAMoveSpecificationRow(BaseDocument)
                                    FixAssetRow.InvNumID = .GetInt32(FInvNumID)
                                    FixAssetRow.InvNumCode = .GetString(FINVNUMCODE)
                                    FixAssetRow.InvNumCaption = .GetString(FINVNUMCAPTION)
                                    ' The stored RowNum is kept. Posted move rows do not get the
                                    ' three depreciation flags, which only the draft move load
                                    ' reads.
                                    FixAssetRow.RowNum = .GetInt32(FROWNUM)
                                    FixAssetRow.BalSyntAccount = .GetString(fBALACC)
                                    FixAssetRow.DepSyntAccount = .GetString(fDEPACC)
                                    FixAssetRow.ExpSyntAccount = .GetString(fEXPACC)
                                    FixAssetRow.DefIncBalSyntAccount = .GetString(fDEFINCBALACC)
                                    FixAssetRow.DefIncDepSyntAccount = .GetString(fDEFINCDEPACC)
                                    FixAssetRow.DefIncExpSyntAccount = .GetString(fDEFINCEXPACC)
                                    FAMoveList.Add(FixAssetRow)
                                End While
                            End With
                        End Using
                    Next

                    ' Clear drops the move query's @OpID parameter before the AMT query adds its
                    ' own.
                    .Parameters.Clear()

                    .CommandText = "asp_LoadFAAMTList"
                    .Parameters.Add("@OpID", System.Data.SqlDbType.BigInt)
                    For Each faOper As FAOperationRow In FAOperList
                        .Parameters("@OpID").Value = faOper.OpID
                        Using reader4 = .ExecuteReader()
                            With reader4
                                fOPID = .GetOrdinal("fOPID")
                                FInvNumID = .GetOrdinal("fINVNUMID")
                                FROWNUM = .GetOrdinal("fROWNUM")
                                FINVNUMCODE = .GetOrdinal("fINVNUMCODE")
                                FINVNUMCAPTION = .GetOrdinal("fINVNUMCAPTION")
                                fDEPART = .GetOrdinal("fDEPART")
                                fEMPLIDRESP = .GetOrdinal("fEMPLIDRESP")
                                fISOPAMT = .GetOrdinal("fISOPAMT")
                                fEXPACC = .GetOrdinal("fEXPACC")
                                fDEFINCEXPACC = .GetOrdinal("fDEFINCEXPACC")
                                fFINDEPSUM = .GetOrdinal("fFINDEPSUM")
                                fTAXDEPSUM = .GetOrdinal("fTAXDEPSUM")
                                fDEFINCDEPSUM = .GetOrdinal("fDEFINCDEPSUM")
                                While .Read()
                                    Dim aExpense As FAAMTRow
                                    aExpense = New FAAMTRow
                                    ' AMT rows keep their OpID from the result set, so AddFAAMTRow
                                    ' and UpdateFAAMTRow can later send each row under its own
                                    ' operation.
                                    aExpense.OpID = .GetInt64(fOPID)
                                    aExpense.InvNumID = .GetInt32(FInvNumID)
                                    aExpense.InvNumCode = .GetString(FINVNUMCODE)
                                    aExpense.InvNumCaption = .GetString(FINVNUMCAPTION)
                                    aExpense.RowNum = .GetInt32(FROWNUM)
                                    aExpense.IsOpAMT = .GetBoolean(fISOPAMT)
                                    aExpense.Department = .GetString(fDEPART)
                                    aExpense.EmplIDResp = .GetInt32(fEMPLIDRESP)
                                    aExpense.ExpSyntAccount = .GetString(fEXPACC)
                                    aExpense.DefIncExpSyntAccount = .GetString(fDEFINCEXPACC)
                                    aExpense.FinDepSum = .GetDecimal(fFINDEPSUM)
                                    aExpense.TaxDepSum = .GetDecimal(fTAXDEPSUM)
                                    aExpense.DefIncDepSum = .GetDecimal(fDEFINCDEPSUM)
                                    FAAMTList.Add(aExpense)
                                End While
                            End With
                        End Using
                    Next

                    .Parameters.Clear()

                    ' Calc lines load last, one row per asset and operation, each with all three
                    ' tracks.
                    .CommandText = "asp_LoadFACalcList"
                    .Parameters.Add("@OpID", System.Data.SqlDbType.BigInt)
                    For Each faOper As FAOperationRow In FAOperList
                        .Parameters("@OpID").Value = faOper.OpID
                        Using reader5 = .ExecuteReader()
                            With reader5
                                fOPID = .GetOrdinal("fOPID")
                                FInvNumID = .GetOrdinal("fINVNUMID")
                                FROWNUM = .GetOrdinal("fROWNUM")
                                FINVNUMCODE = .GetOrdinal("fINVNUMCODE")
                                FINVNUMCAPTION = .GetOrdinal("fINVNUMCAPTION")
                                fFINISDATACHANGED = .GetOrdinal("fFINISDATACHANGED")
                                fFINBALSUM = .GetOrdinal("fFINBALSUM")
                                fFINISDEPRECIATE = .GetOrdinal("fFINISDEPRECIATE")
                                fFINLIQSUM = .GetOrdinal("fFINLIQSUM")
                                fFINUSEFULLIFE = .GetOrdinal("fFINUSEFULLIFE")

                                fTAXISDATACHANGED = .GetOrdinal("fTAXISDATACHANGED")
                                fTAXBALSUM = .GetOrdinal("fTAXBALSUM")
                                fTAXISDEPRECIATE = .GetOrdinal("fTAXISDEPRECIATE")
                                fTAXLIQSUM = .GetOrdinal("fTAXLIQSUM")
                                fTAXUSEFULLIFE = .GetOrdinal("fTAXUSEFULLIFE")

                                fDEFINCISDATACHANGED = .GetOrdinal("fDEFINCISDATACHANGED")
                                fDEFINCBALSUM = .GetOrdinal("fDEFINCBALSUM")
                                fDEFINCISDEPRECIATE = .GetOrdinal("fDEFINCISDEPRECIATE")
                                fDEFINCUSEFULLIFE = .GetOrdinal("fDEFINCUSEFULLIFE")

                                While .Read()
                                    Dim aFACalcRow As FACalcRow
                                    aFACalcRow = New FACalcRow
                                    aFACalcRow.OpID = .GetInt64(fOPID)
                                    aFACalcRow.InvNumID = .GetInt32(FInvNumID)
                                    aFACalcRow.InvNumCode = .GetString(FINVNUMCODE)
                                    aFACalcRow.InvNumCaption = .GetString(FINVNUMCAPTION)
                                    aFACalcRow.RowNum = .GetInt32(FROWNUM)

                                    ' The posted load is the only path that reads the three
                                    ' IsDataChanged flags from the database.
                                    aFACalcRow.FinIsDataChanged = .GetBoolean(fFINISDATACHANGED)
                                    aFACalcRow.FinBalSum = .GetDecimal(fFINBALSUM)
                                    aFACalcRow.FinIsDepreciate = .GetBoolean(fFINISDEPRECIATE)
                                    aFACalcRow.FinLiqSum = .GetDecimal(fFINLIQSUM)
                                    ' GetInt16 needs a smallint column. A useful-life column of
                                    ' another integer type would throw InvalidCastException.
                                    aFACalcRow.FinUslLife = .GetInt16(fFINUSEFULLIFE)

                                    aFACalcRow.TaxIsDataChanged = .GetBoolean(fTAXISDATACHANGED)
                                    aFACalcRow.TaxBalSum = .GetDecimal(fTAXBALSUM)
                                    aFACalcRow.TaxIsDepreciate = .GetBoolean(fTAXISDEPRECIATE)
                                    aFACalcRow.TaxLiqSum = .GetDecimal(fTAXLIQSUM)
                                    aFACalcRow.TaxUslLife = .GetInt16(fTAXUSEFULLIFE)

                                    aFACalcRow.DefIncIsDataChanged = .GetBoolean(fDEFINCISDATACHANGED)
                                    aFACalcRow.DefIncBalSum = .GetDecimal(fDEFINCBALSUM)
                                    aFACalcRow.DefIncIsDepreciate = .GetBoolean(fDEFINCISDEPRECIATE)
                                    aFACalcRow.DefIncUslLife = .GetInt16(fDEFINCUSEFULLIFE)

                                    FACalcList.Add(aFACalcRow)
                                End While
                            End With
                        End Using
                    Next
                Else
                    ' Draft branches are chosen by document type. StartDate drafts read calc
                    ' lines, amortisation drafts read AMT lines, and every other type reads move
                    ' lines and, if it is not a movement type, the 5Docs row.
                    If mDocType = DocumentType.FASTR_StartDateDoc Then
                        .Parameters.Clear()
                        .CommandText = "asp_LoadFADraftCalcList"
                        ' Draft documents keep their lines under the first operation only, so
                        ' just FAOperList(0) is queried.
                        .Parameters.Add("@OpID", System.Data.SqlDbType.BigInt).Value = FAOperList(0).OpID
                        Using reader6 = .ExecuteReader()
                            With reader6
                                fOPID = .GetOrdinal("fOPID")
                                FInvNumID = .GetOrdinal("fINVNUMID")
                                FROWNUM = .GetOrdinal("fROWNUM")
                                FINVNUMCODE = .GetOrdinal("fINVNUMCODE")
                                FINVNUMCAPTION = .GetOrdinal("fINVNUMCAPTION")

                                ' StartDate drafts store only the flag, useful life and
                                ' liquidation sum per track, with no DefInc liquidation sum. This
                                ' matches what AddFADraftCalcRow writes.
                                fFINISDEPRECIATE = .GetOrdinal("fFINISDEPRECIATE")
                                fFINUSEFULLIFE = .GetOrdinal("fFINUSEFULLIFE")
                                fFINLIQSUM = .GetOrdinal("fFINLIQSUM")

                                fTAXISDEPRECIATE = .GetOrdinal("fTAXISDEPRECIATE")
                                fTAXUSEFULLIFE = .GetOrdinal("fTAXUSEFULLIFE")
                                fTAXLIQSUM = .GetOrdinal("fTAXLIQSUM")

                                fDEFINCISDEPRECIATE = .GetOrdinal("fDEFINCISDEPRECIATE")
                                fDEFINCUSEFULLIFE = .GetOrdinal("fDEFINCUSEFULLIFE")

                                ' Draft calc rows carry no balance sums. Those fields and the
                                ' IsDataChanged flags keep their constructor values.
                                While .Read()
                                    Dim aFACalcRow As FACalcRow
                                    aFACalcRow = New FACalcRow
                                    aFACalcRow.OpID = .GetInt64(fOPID)
                                    aFACalcRow.InvNumID = .GetInt32(FInvNumID)
                                    aFACalcRow.InvNumCode = .GetString(FINVNUMCODE)
                                    aFACalcRow.InvNumCaption = .GetString(FINVNUMCAPTION)
                                    ' RowNum is taken as stored. AddFADraftCalcRow numbered it by
                                    ' list position when it was written.
                                    aFACalcRow.RowNum = .GetInt32(FROWNUM)

                                    aFACalcRow.FinIsDepreciate = .GetBoolean(fFINISDEPRECIATE)
                                    aFACalcRow.FinUslLife = .GetInt16(fFINUSEFULLIFE)
                                    aFACalcRow.FinLiqSum = .GetDecimal(fFINLIQSUM)

                                    aFACalcRow.TaxIsDepreciate = .GetBoolean(fTAXISDEPRECIATE)
                                    aFACalcRow.TaxUslLife = .GetInt16(fTAXUSEFULLIFE)
                                    aFACalcRow.TaxLiqSum = .GetDecimal(fTAXLIQSUM)

                                    aFACalcRow.DefIncIsDepreciate = .GetBoolean(fDEFINCISDEPRECIATE)
                                    aFACalcRow.DefIncUslLife = .GetInt16(fDEFINCUSEFULLIFE)

                                    FACalcList.Add(aFACalcRow)
                                End While
                            End With
                        End Using
                    ElseIf mDocType = DocumentType.FAAMT_AmortisationDoc Then
                        .Parameters.Clear()
                        .CommandText = "asp_LoadFADraftAMTList"
                        .Parameters.Add("@OpID", System.Data.SqlDbType.BigInt).Value = FAOperList(0).OpID
                        Using reader7 = .ExecuteReader()
                            With reader7
                                fOPID = .GetOrdinal("fOPID")
                                FInvNumID = .GetOrdinal("fINVNUMID")
                                FROWNUM = .GetOrdinal("fROWNUM")
                                FINVNUMCODE = .GetOrdinal("fINVNUMCODE")
                                FINVNUMCAPTION = .GetOrdinal("fINVNUMCAPTION")
                                fEXPACC = .GetOrdinal("fEXPACC")
                                fDEFINCEXPACC = .GetOrdinal("fDEFINCEXPACC")
                                ' Draft AMT rows carry only accounts. OpID-level fields and
                                ' all depreciation sums stay at the constructor defaults of
                                ' -1, empty and 0.
                                While .Read()
                                    Dim aExpense As FAAMTRow
                                    aExpense = New FAAMTRow
                                    aExpense.OpID = .GetInt64(fOPID)
                                    aExpense.InvNumID = .GetInt32(FInvNumID)
                                    aExpense.InvNumCode = .GetString(FINVNUMCODE)
                                    aExpense.InvNumCaption = .GetString(FINVNUMCAPTION)
                                    aExpense.RowNum = .GetInt32(FROWNUM)
                                    ' These two accounts are exactly what AddFADraftAMTRow stores
                                    ' per row.
                                    aExpense.ExpSyntAccount = .GetString(fEXPACC)
                                    aExpense.DefIncExpSyntAccount = .GetString(fDEFINCEXPACC)
                                    FAAMTList.Add(aExpense)
                                End While
                            End With
                        End Using
                    Else

                        ' This branch covers every draft type other than StartDate and
                        ' amortisation, including the movement types and the 5Docs types.
                        .Parameters.Clear()

                        .CommandText = "asp_LoadFADraftMoveList"
                        .Parameters.Add("@OpID", System.Data.SqlDbType.BigInt).Value = FAOperList(0).OpID
                        Using reader2 = .ExecuteReader()
                            With reader2
                                fOPID = .GetOrdinal("fOPID")
                                FInvNumID = .GetOrdinal("fINVNUMID")
                                FROWNUM = .GetOrdinal("fROWNUM")
                                FINVNUMCODE = .GetOrdinal("fINVNUMCODE")
                                FINVNUMCAPTION = .GetOrdinal("fINVNUMCAPTION")
                                fBALACC = .GetOrdinal("fBALACC")
                                fDEPACC = .GetOrdinal("fDEPACC")
                                fEXPACC = .GetOrdinal("fEXPACC")
                                fDEFINCBALACC = .GetOrdinal("fDEFINCBALACC")
                                fDEFINCDEPACC = .GetOrdinal("fDEFINCDEPACC")
                                fDEFINCEXPACC = .GetOrdinal("fDEFINCEXPACC")
                                fFINISDEPRECIATE = .GetOrdinal("fFINISDEPRECIATE")
                                fTAXISDEPRECIATE = .GetOrdinal("fTAXISDEPRECIATE")
                                fDEFINCISDEPRECIATE = .GetOrdinal("fDEFINCISDEPRECIATE")
                                While .Read()
                                    Dim FAMoveRow As FAMOV_Movement.FAMoveSpecificationRow
                                    FAMoveRow = New FAMOV_Movement.FAMoveSpecificationRow(BaseDocument)
                                    FAMoveRow.InvNumID = .GetInt32(FInvNumID)
                                    FAMoveRow.InvNumCode = .GetString(FINVNUMCODE)
                                    FAMoveRow.InvNumCaption = .GetString(FINVNUMCAPTION)
                                    FAMoveRow.RowNum = .GetInt32(FROWNUM)
                                    FAMoveRow.BalSyntAccount = .GetString(fBALACC)
                                    FAMoveRow.DepSyntAccount = .GetString(fDEPACC)
                                    FAMoveRow.ExpSyntAccount = .GetString(fEXPACC)
                                    FAMoveRow.DefIncBalSyntAccount = .GetString(fDEFINCBALACC)
                                    FAMoveRow.DefIncDepSyntAccount = .GetString(fDEFINCDEPACC)
                                    FAMoveRow.DefIncExpSyntAccount = .GetString(fDEFINCEXPACC)
                                    ' The three depreciation flags are read only in this draft
                                    ' branch and come from the values AddFADraftMoveRow stores.
                                    FAMoveRow.FinIsDepreciate = .GetBoolean(fFINISDEPRECIATE)
                                    FAMoveRow.TaxIsDepreciate = .GetBoolean(fTAXISDEPRECIATE)
                                    FAMoveRow.DefIncIsDepreciate = .GetBoolean(fDEFINCISDEPRECIATE)
                                    FAMoveList.Add(FAMoveRow)
                                End While
                            End With
                        End Using

                        ' Movement-type drafts have only the move list. The other draft types
                        ' also have one 5Docs calc row.
                        If Not BOS.CS.IsFixedAssetsMovementTypeOfDocument(mDocType) Then
                            .Parameters.Clear()

                            ' The 5Docs procedure returns New-prefixed columns for all three
                            ' tracks of one asset of the first operation.
                            .CommandText = "asp_LoadFADraft5Docs"
                            .Parameters.Add("@OpID", System.Data.SqlDbType.BigInt).Value = FAOperList(0).OpID

                            ' The reader name is reused here. The earlier reader2 was already
                            ' disposed when its Using block ended.
                            Using reader2 = .ExecuteReader()
                                Dim FACalcRow As FACalcRow
                                With reader2
                                    fOPID = .GetOrdinal("fOPID")
                                    FInvNumID = .GetOrdinal("fINVNUMID")
                                    FINVNUMCODE = .GetOrdinal("fINVNUMCODE")
                                    FINVNUMCAPTION = .GetOrdinal("fINVNUMCAPTION")
                                    ' The New-prefixed columns are read into the ordinary Fin,
                                    ' Tax and DefInc fields. This mirrors how
                                    ' AddFADraftREC_RVL_PRT_PUR_PPPRow writes them.
                                    fFINBALSUM = .GetOrdinal("fFINNEWBALSUM")
                                    fFINISDEPRECIATE = .GetOrdinal("fFINNEWISDEPRECIATE")
                                    fFINUSEFULLIFE = .GetOrdinal("fFINNEWUSEFULLIFE")
                                    fFINLIQSUM = .GetOrdinal("fFINNEWLIQSUM")
                                    ' The DepSum ordinals, which hold AMT sums in the posted
                                    ' branch, here point at the New depreciation columns and feed
                                    ' the three NewDepSum fields.
                                    fFINDEPSUM = .GetOrdinal("fFINNEWDEPSUM")
                                    fTAXBALSUM = .GetOrdinal("fTAXNEWBALSUM")
                                    fTAXISDEPRECIATE = .GetOrdinal("fTAXNEWISDEPRECIATE")
                                    fTAXUSEFULLIFE = .GetOrdinal("fTAXNEWUSEFULLIFE")
                                    fTAXLIQSUM = .GetOrdinal("fTAXNEWLIQSUM")
                                    fTAXDEPSUM = .GetOrdinal("fTAXNEWDEPSUM")
                                    fDEFINCBALSUM = .GetOrdinal("fDEFINCNEWBALSUM")
                                    fDEFINCISDEPRECIATE = .GetOrdinal("fDEFINCNEWISDEPRECIATE")
                                    fDEFINCUSEFULLIFE = .GetOrdinal("fDEFINCNEWUSEFULLIFE")
                                    fDEFINCDEPSUM = .GetOrdinal("fDEFINCNEWDEPSUM")
                                    ' If no row comes back, FACalcList stays empty for this
                                    ' document.
                                    If .Read() Then
                                        FACalcRow = New FACalcRow
                                        FACalcRow.OpID = .GetInt64(fOPID)
                                        FACalcRow.InvNumID = .GetInt32(FInvNumID)
                                        FACalcRow.InvNumCode = .GetString(FINVNUMCODE)
                                        FACalcRow.InvNumCaption = .GetString(FINVNUMCAPTION)
                                        ' The 5Docs draft stores one asset per operation, so
                                        ' only the first result row is read and its RowNum is
                                        ' fixed at 0.
                                        FACalcRow.RowNum = 0                                            'RowNum

                                        ' Trace: a 5Docs result with fFINNEWBALSUM 1000 and
                                        ' fFINNEWDEPSUM 200 gives FinBalSum 1000 and FinNewDepSum
                                        ' 200. These are the same fields
                                        ' AddFADraftREC_RVL_PRT_PUR_PPPRow sends back as
                                        ' @FinNewBalSum and @FinNewDepSum.
                                        FACalcRow.FinBalSum = .GetDecimal(fFINBALSUM)
                                        FACalcRow.FinIsDepreciate = .GetBoolean(fFINISDEPRECIATE)
                                        FACalcRow.FinUslLife = .GetInt16(fFINUSEFULLIFE)
                                        FACalcRow.FinLiqSum = .GetDecimal(fFINLIQSUM)
                                        FACalcRow.FinNewDepSum = .GetDecimal(fFINDEPSUM)


                                        FACalcRow.TaxBalSum = .GetDecimal(fTAXBALSUM)
                                        FACalcRow.TaxIsDepreciate = .GetBoolean(fTAXISDEPRECIATE)
                                        FACalcRow.TaxUslLife = .GetInt16(fTAXUSEFULLIFE)
                                        FACalcRow.TaxLiqSum = .GetDecimal(fTAXLIQSUM)
                                        FACalcRow.TaxNewDepSum = .GetDecimal(fTAXDEPSUM)

                                        ' No liquidation sum is read for the DefInc track, in line
                                        ' with the calc row having no DefInc liquidation field.
                                        FACalcRow.DefIncBalSum = .GetDecimal(fDEFINCBALSUM)
                                        FACalcRow.DefIncIsDepreciate = .GetBoolean(fDEFINCISDEPRECIATE)
                                        FACalcRow.DefIncUslLife = .GetInt16(fDEFINCUSEFULLIFE)
                                        FACalcRow.DefIncNewDepSum = .GetDecimal(fDEFINCDEPSUM)

                                        ' At most one row is added, so FACalcList holds zero or
                                        ' one row for these drafts.
                                        FACalcList.Add(FACalcRow)
                                    End If                                      'Read
                                End With                                        'reader2
                            End Using                                       'Using reader2
                        End If
                    End If
                End If
            End With
        End Using

    End Sub

    ''' <summary>
    ''' Inserts the given operations in list order under the base document's ISN and order
    ''' number.
    ''' </summary>
    Protected Friend Sub AddFAOperationRow(ByVal mFAOperRows As List(Of FAOperationRow))
        ' Byte counter for @OpIndex, starting at 0 for the first row of the list.
        Dim mDepOper As Byte
        Using com As New SqlCommand
            With com
                .Connection = BOS.Connection
                .CommandType = System.Data.CommandType.StoredProcedure
                .CommandText = "asp_addFAOperation"
                ' @ISN and @OrderNum are fixed for the whole call, so every operation in the list
                ' is stored under the same document.
                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                .Parameters.Add("@OrderNum", SqlDbType.Int).Value = mBaseDocument.DocOrderNum
                ' The per-row parameters are added once with no value and filled again for each
                ' row inside the loop.
                .Parameters.Add("@Date", SqlDbType.SmallDateTime)
                ' Op is sent as Char(3) and departments as NChar(3). SqlClient cuts longer
                ' strings to the declared size.
                .Parameters.Add("@Op", SqlDbType.Char, 3)
                ' TinyInt matches the Byte counter that feeds it.
                .Parameters.Add("@OpIndex", SqlDbType.TinyInt)
                .Parameters.Add("@DepartOut", SqlDbType.NChar, 3)
                .Parameters.Add("@DepartIn", SqlDbType.NChar, 3)
                .Parameters.Add("@EmplIDRespOut", SqlDbType.Int)
                .Parameters.Add("@EmplIDRespIn", SqlDbType.Int)
                ' Because its direction is Output, SqlClient fills this parameter's Value after
                ' each ExecuteNonQuery, so it can be read inside the loop.
                .Parameters.Add("@OpID", SqlDbType.BigInt).Direction = System.Data.ParameterDirection.Output
                mDepOper = 0
                ' Rows are inserted one call at a time in list order. An exception partway through
                ' leaves the earlier inserts in place within whatever transaction BOS holds.
                For Each faOper As FAOperationRow In mFAOperRows
                    .Parameters("@Date").Value = faOper.Date
                    .Parameters("@Op").Value = faOper.Op
                    ' OpIndex is the row's position in the list, counted from 0.
                    ' faOper.OpIndex itself is never sent.
                    .Parameters("@OpIndex").Value = mDepOper
                    .Parameters("@DepartOut").Value = faOper.DepartmentOut
                    .Parameters("@DepartIn").Value = faOper.DepartmentIn
                    .Parameters("@EmplIDRespOut").Value = faOper.EmplIDRespOut
                    .Parameters("@EmplIDRespIn").Value = faOper.EmplIDRespIn
                    .ExecuteNonQuery()
                    ' The database-assigned ID is written back into the caller's row object.
                    ' Line inserts that take an OpID need to run after this.
                    faOper.OpID = CLng(.Parameters("@OpID").Value)
                    ' mDepOper + 1 is an Integer, so CByte throws OverflowException on
                    ' reaching 256. The 256th operation is inserted first and the throw comes
                    ' after it, so at most 256 operations fit in one call.
                    mDepOper = CByte(mDepOper + 1)
                Next
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Sends the editable operation fields for each row. OpIndex and OpID are not part of this
    ''' call.
    ''' </summary>
    Protected Friend Sub UpdateFAOperationRow(ByVal mFAOperRows As List(Of FAOperationRow))
        Using com As New SqlCommand
            With com
                .Connection = BOS.Connection
                .CommandType = System.Data.CommandType.StoredProcedure
                .CommandText = "asp_editFAOperation"
                ' Every row is sent under the same @ISN and @OrderNum. Only the six field values
                ' change between calls.
                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                .Parameters.Add("@OrderNum", SqlDbType.Int).Value = mBaseDocument.DocOrderNum
                .Parameters.Add("@RowCount", SqlDbType.Int).Direction = System.Data.ParameterDirection.Output
                .Parameters.Add("@Date", SqlDbType.SmallDateTime)
                .Parameters.Add("@Op", SqlDbType.Char, 3)
                .Parameters.Add("@DepartOut", SqlDbType.NChar, 3)
                .Parameters.Add("@DepartIn", SqlDbType.NChar, 3)
                .Parameters.Add("@EmplIDRespOut", SqlDbType.Int)
                .Parameters.Add("@EmplIDRespIn", SqlDbType.Int)
                For Each faOper As FAOperationRow In mFAOperRows
                    .Parameters("@Date").Value = faOper.Date
                    .Parameters("@Op").Value = faOper.Op
                    .Parameters("@DepartOut").Value = faOper.DepartmentOut
                    .Parameters("@DepartIn").Value = faOper.DepartmentIn
                    .Parameters("@EmplIDRespOut").Value = faOper.EmplIDRespOut
                    .Parameters("@EmplIDRespIn").Value = faOper.EmplIDRespIn
                    .ExecuteNonQuery()
                Next
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Inserts posted move lines for one operation.
    ''' </summary>
    Protected Friend Sub AddFAMoveRow(ByVal OpID As Int64, ByVal mFAMoveRows As List(Of FAMOV_Movement.FAMoveSpecificationRow))
        Using com As New SqlCommand
            With com
                .Connection = BOS.Connection
                .CommandType = System.Data.CommandType.StoredProcedure
                .CommandText = "asp_addFAMoveList"
                ' One OpID is set before the loop for all rows, so every row in the list is stored
                ' under that operation.
                .Parameters.Add("@OpID", SqlDbType.BigInt).Value = OpID
                .Parameters.Add("@InvNumID", SqlDbType.Int)
                .Parameters.Add("@RowNum", SqlDbType.Int)
                ' Account codes are sent as NVarChar(12), and longer values are cut to 12
                ' characters.
                .Parameters.Add("@BalAcc", SqlDbType.NVarChar, 12)
                .Parameters.Add("@DepAcc", SqlDbType.NVarChar, 12)
                .Parameters.Add("@ExpAcc", SqlDbType.NVarChar, 12)
                .Parameters.Add("@DefIncBalAcc", SqlDbType.NVarChar, 12)
                .Parameters.Add("@DefIncDepAcc", SqlDbType.NVarChar, 12)
                .Parameters.Add("@DefIncExpAcc", SqlDbType.NVarChar, 12)
                ' Starting at -1 gives the first row 0. For example, rows A, B and C go out with
                ' RowNum 0, 1 and 2.
                Dim mRowIndex As Integer = -1
                For Each FAMove As FAMOV_Movement.FAMoveSpecificationRow In mFAMoveRows
                    mRowIndex = mRowIndex + 1
                    .Parameters("@InvNumID").Value = FAMove.InvNumID
                    ' RowNum is the position in the passed list, counted from 0. Any RowNum
                    ' already on the row is ignored, so list order decides the stored order.
                    .Parameters("@RowNum").Value = mRowIndex
                    .Parameters("@BalAcc").Value = FAMove.BalSyntAccount
                    .Parameters("@DepAcc").Value = FAMove.DepSyntAccount
                    .Parameters("@ExpAcc").Value = FAMove.ExpSyntAccount
                    .Parameters("@DefIncBalAcc").Value = FAMove.DefIncBalSyntAccount
                    .Parameters("@DefIncDepAcc").Value = FAMove.DefIncDepSyntAccount
                    .Parameters("@DefIncExpAcc").Value = FAMove.DefIncExpSyntAccount
                    .ExecuteNonQuery()
                Next
            End With
        End Using
    End Sub

    Protected Friend Sub UpdateFAMoveRow(ByVal OpID As Int64, ByVal mFAMoveRows As List(Of FAMOV_Movement.FAMoveSpecificationRow))
        Using com As New SqlCommand
            With com
                .Connection = BOS.Connection
                .CommandType = System.Data.CommandType.StoredProcedure
                .CommandText = "asp_editFAMoveList"
                .Parameters.Add("@OpID", SqlDbType.BigInt).Value = OpID
                ' Declared as outputs, so their values are available after each ExecuteNonQuery.
                .Parameters.Add("@Status", SqlDbType.Int).Direction = System.Data.ParameterDirection.Output
                .Parameters.Add("@RowCount", SqlDbType.Int).Direction = System.Data.ParameterDirection.Output
                .Parameters.Add("@InvNumID", SqlDbType.Int)
                .Parameters.Add("@BalAcc", SqlDbType.NVarChar, 12)
                .Parameters.Add("@DepAcc", SqlDbType.NVarChar, 12)
                .Parameters.Add("@ExpAcc", SqlDbType.NVarChar, 12)
                .Parameters.Add("@DefIncBalAcc", SqlDbType.NVarChar, 12)
                .Parameters.Add("@DefIncDepAcc", SqlDbType.NVarChar, 12)
                .Parameters.Add("@DefIncExpAcc", SqlDbType.NVarChar, 12)
                ' No RowNum is sent, so reordering the list has no effect on stored order.
                For Each FAMove As FAMOV_Movement.FAMoveSpecificationRow In mFAMoveRows
                    .Parameters("@InvNumID").Value = FAMove.InvNumID
                    .Parameters("@BalAcc").Value = FAMove.BalSyntAccount
                    .Parameters("@DepAcc").Value = FAMove.DepSyntAccount
                    .Parameters("@ExpAcc").Value = FAMove.ExpSyntAccount
                    .Parameters("@DefIncBalAcc").Value = FAMove.DefIncBalSyntAccount
                    .Parameters("@DefIncDepAcc").Value = FAMove.DefIncDepSyntAccount
                    .Parameters("@DefIncExpAcc").Value = FAMove.DefIncExpSyntAccount
                    .ExecuteNonQuery()
                    ' @Status is read after each row but does not stop the loop or raise an
                    ' error.
                    Dim mStatus As Integer = CInt(.Parameters("@Status").Value)
                Next
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Inserts posted calc lines. Money parameters accept Decimal values up to about 922
    ''' trillion.
    ''' </summary>
    Protected Friend Sub AddFACalcRow(ByVal mFACalcRows As List(Of FACalcRow))
        Using com As New SqlCommand
            With com
                .Connection = BOS.Connection
                .CommandType = System.Data.CommandType.StoredProcedure
                .CommandText = "asp_addFACalcList"
                .Parameters.Add("@OpID", SqlDbType.BigInt)
                .Parameters.Add("@InvNumID", SqlDbType.Int)
                .Parameters.Add("@RowNum", SqlDbType.Int)
                .Parameters.Add("@FinIsDataChanged", SqlDbType.Bit)
                .Parameters.Add("@FinBalSum", SqlDbType.Money)
                .Parameters.Add("@FinIsDepreciate", SqlDbType.Bit)
                .Parameters.Add("@FinLiqSum", SqlDbType.Money)
                .Parameters.Add("@FinUsefulLife", SqlDbType.SmallInt)

                .Parameters.Add("@TaxIsDataChanged", SqlDbType.Bit)
                .Parameters.Add("@TaxBalSum", SqlDbType.Money)
                .Parameters.Add("@TaxIsDepreciate", SqlDbType.Bit)
                .Parameters.Add("@TaxLiqSum", SqlDbType.Money)
                .Parameters.Add("@TaxUsefulLife", SqlDbType.SmallInt)

                .Parameters.Add("@DefIncIsDataChanged", SqlDbType.Bit)
                .Parameters.Add("@DefIncBalSum", SqlDbType.Money)
                .Parameters.Add("@DefIncIsDepreciate", SqlDbType.Bit)
                .Parameters.Add("@DefIncUsefulLife", SqlDbType.SmallInt)
                ' Both counters start at -1. The first row with a real InvNumID moves mRowIndex to
                ' 0.
                Dim mRowIndex As Integer = -1
                Dim mOldInvNumId As Integer = -1
                For Each FACalc As FACalcRow In mFACalcRows
                    ' RowNum goes up only when the asset changes from the previous row, so
                    ' consecutive rows for one asset share a number. For example, InvNumIDs 7,
                    ' 7, 9, 7 get RowNums 0, 0, 1, 2. The list must be grouped by asset for
                    ' each asset to get one number. If the first row still has InvNumID -1, it
                    ' is written with RowNum -1.
                    If mOldInvNumId <> FACalc.InvNumID Then
                        mRowIndex = mRowIndex + 1
                    End If
                    mOldInvNumId = FACalc.InvNumID
                    ' OpID is taken from each row, so one call can write lines for several
                    ' operations.
                    .Parameters("@OpID").Value = FACalc.OpID
                    ' mOldInvNumId equals FACalc.InvNumID at this point, because it was just
                    ' assigned.
                    .Parameters("@InvNumID").Value = mOldInvNumId
                    .Parameters("@RowNum").Value = mRowIndex

                    ' The IsDataChanged flags are sent as they stand on the row. A row built with
                    ' the constructor and left unchanged sends True for Fin and Tax and False for
                    ' DefInc.
                    .Parameters("@FinIsDataChanged").Value = FACalc.FinIsDataChanged
                    .Parameters("@FinBalSum").Value = FACalc.FinBalSum
                    .Parameters("@FinIsDepreciate").Value = FACalc.FinIsDepreciate
                    .Parameters("@FinLiqSum").Value = FACalc.FinLiqSum
                    ' Int16 useful life goes straight into the SmallInt parameter, so no value on
                    ' the row can exceed the column's range.
                    .Parameters("@FinUsefulLife").Value = FACalc.FinUslLife

                    .Parameters("@TaxIsDataChanged").Value = FACalc.TaxIsDataChanged
                    .Parameters("@TaxBalSum").Value = FACalc.TaxBalSum
                    .Parameters("@TaxIsDepreciate").Value = FACalc.TaxIsDepreciate
                    .Parameters("@TaxLiqSum").Value = FACalc.TaxLiqSum
                    .Parameters("@TaxUsefulLife").Value = FACalc.TaxUslLife

                    .Parameters("@DefIncIsDataChanged").Value = FACalc.DefIncIsDataChanged
                    .Parameters("@DefIncBalSum").Value = FACalc.DefIncBalSum
                    .Parameters("@DefIncIsDepreciate").Value = FACalc.DefIncIsDepreciate
                    .Parameters("@DefIncUsefulLife").Value = FACalc.DefIncUslLife

                    .ExecuteNonQuery()
                Next
            End With
        End Using

    End Sub

    ''' <summary>
    ''' Inserts posted amortisation lines, grouping RowNum by asset.
    ''' </summary>
    Protected Friend Sub AddFAAMTRow(ByVal mFAAMTRows As List(Of FAAMTRow))
        Using com As New SqlCommand
            With com
                .Connection = BOS.Connection
                .CommandType = System.Data.CommandType.StoredProcedure
                .CommandText = "asp_addFAAMTList"
                .Parameters.Add("@OpID", SqlDbType.BigInt)
                .Parameters.Add("@InvNumID", SqlDbType.Int)
                .Parameters.Add("@RowNum", SqlDbType.Int)
                .Parameters.Add("@IsOpAMT", SqlDbType.Bit)
                .Parameters.Add("@Depart", SqlDbType.NChar, 3)
                .Parameters.Add("@EmplIDResp", SqlDbType.Int)
                .Parameters.Add("@ExpAcc", SqlDbType.NVarChar, 12)
                .Parameters.Add("@DefIncExpAcc", SqlDbType.NVarChar, 12)
                .Parameters.Add("@FinDepSum", SqlDbType.Money)
                .Parameters.Add("@TaxDepSum", SqlDbType.Money)
                .Parameters.Add("@DefIncDepSum", SqlDbType.Money)
                ' Same two-counter grouping as AddFACalcRow, both starting from -1.
                Dim mRowIndex As Integer = -1
                Dim mOldInvNumId As Integer = -1
                For Each Row As FAAMTRow In mFAAMTRows
                    ' Same grouping as AddFACalcRow. For example, InvNumIDs 5, 5, 8 give
                    ' RowNums 0, 0, 1, and an asset that shows up again later gets a new
                    ' number.
                    If mOldInvNumId <> Row.InvNumID Then
                        mRowIndex = mRowIndex + 1
                    End If
                    mOldInvNumId = Row.InvNumID
                    ' Taking OpID from each row lets one list hold AMT lines of several
                    ' operations.
                    .Parameters("@OpID").Value = Row.OpID
                    .Parameters("@InvNumID").Value = mOldInvNumId
                    .Parameters("@RowNum").Value = mRowIndex
                    .Parameters("@IsOpAMT").Value = Row.IsOpAMT
                    .Parameters("@Depart").Value = Row.Department
                    .Parameters("@EmplIDResp").Value = Row.EmplIDResp
                    .Parameters("@ExpAcc").Value = Row.ExpSyntAccount
                    .Parameters("@DefIncExpAcc").Value = Row.DefIncExpSyntAccount
                    ' The Fin, Tax and DefInc sums go out as Money. The posted load reads them
                    ' back with GetDecimal.
                    .Parameters("@FinDepSum").Value = Row.FinDepSum
                    .Parameters("@TaxDepSum").Value = Row.TaxDepSum
                    .Parameters("@DefIncDepSum").Value = Row.DefIncDepSum
                    .ExecuteNonQuery()
                Next
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Sends every field of each AMT row through asp_editFAAMTList, keyed by the row's own OpID and
    ''' InvNumID. RowNum is not part of the call.
    ''' </summary>
    Protected Friend Sub UpdateFAAMTRow(ByVal mFAAMTRows As List(Of FAAMTRow))
        Using com As New SqlCommand
            With com
                .Connection = BOS.Connection
                .CommandType = System.Data.CommandType.StoredProcedure
                .CommandText = "asp_editFAAMTList"
                .Parameters.Add("@OpID", SqlDbType.BigInt)
                .Parameters.Add("@Status", SqlDbType.Int).Direction = System.Data.ParameterDirection.Output
                .Parameters.Add("@RowCount", SqlDbType.Int).Direction = System.Data.ParameterDirection.Output
                .Parameters.Add("@InvNumID", SqlDbType.Int)
                .Parameters.Add("@IsOpAMT", SqlDbType.Bit)
                .Parameters.Add("@Depart", SqlDbType.NChar, 3)
                .Parameters.Add("@EmplIDResp", SqlDbType.Int)
                .Parameters.Add("@ExpAcc", SqlDbType.NVarChar, 12)
                .Parameters.Add("@DefIncExpAcc", SqlDbType.NVarChar, 12)
                .Parameters.Add("@FinDepSum", SqlDbType.Money)
                .Parameters.Add("@TaxDepSum", SqlDbType.Money)
                .Parameters.Add("@DefIncDepSum", SqlDbType.Money)
                For Each Row As FAAMTRow In mFAAMTRows
                    ' OpID comes from each row. Rows built without one still carry -1.
                    .Parameters("@OpID").Value = Row.OpID
                    .Parameters("@InvNumID").Value = Row.InvNumID
                    .Parameters("@IsOpAMT").Value = Row.IsOpAMT
                    .Parameters("@Depart").Value = Row.Department
                    .Parameters("@EmplIDResp").Value = Row.EmplIDResp
                    .Parameters("@ExpAcc").Value = Row.ExpSyntAccount
                    .Parameters("@DefIncExpAcc").Value = Row.DefIncExpSyntAccount
                    .Parameters("@FinDepSum").Value = Row.FinDepSum
                    .Parameters("@TaxDepSum").Value = Row.TaxDepSum
                    .Parameters("@DefIncDepSum").Value = Row.DefIncDepSum
                    .ExecuteNonQuery()
                    ' As in UpdateFAMoveRow, @Status is read and then discarded.
                    Dim mStatus As Integer = CInt(.Parameters("@Status").Value)
                Next
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Writes the current balance of one asset for all three tracks. The procedure is chosen by
    ''' document state and type.
    ''' </summary>
    Protected Friend Sub UpdateFARestNew(ByVal intInvNumID As Integer, ByVal MoveLastDate As Date,
                                       ByVal State As String, ByVal Department As String, ByVal intEmplIDResp As Integer,
                                       ByVal BalSyntAccount As String, ByVal DepSyntAccount As String, ByVal ExpSyntAccount As String,
                                       ByVal DefIncBalSyntAccount As String, ByVal DefIncDepSyntAccount As String, ByVal DefIncExpSyntAccount As String,
                                       ByVal FinCalcLastDate As Date, ByVal FinBalSum As Decimal,
                                       ByVal FinIsDepreciate As Boolean, ByVal FinLiqSum As Decimal,
                                       ByVal FinUsefulLife As Int16, ByVal FinDepSum As Decimal,
                                       ByVal TaxCalcLastDate As Date, ByVal TaxBalSum As Decimal,
                                       ByVal TaxIsDepreciate As Boolean, ByVal TaxLiqSum As Decimal,
                                       ByVal TaxUsefulLife As Int16, ByVal TaxDepSum As Decimal,
                                       ByVal DefIncCalcLastDate As Date, ByVal DefIncBalSum As Decimal,
                                       ByVal DefIncIsDepreciate As Boolean, ByVal DefIncUsefulLife As Int16,
                                       ByVal DefIncDepSum As Decimal, ByVal AMTLastDate As Date,
                                       ByVal FinFullDepSum As Decimal, ByVal TaxFullDepSum As Decimal,
                                       ByVal DefIncFullDepSum As Decimal)
        Using com As New SqlCommand
            With com
                .Connection = BOS.Connection
                .CommandType = System.Data.CommandType.StoredProcedure
                ' Posted documents always edit an existing balance. Unsaved or draft purchase
                ' and purchase-with-commissioning documents add a new one, and all other types
                ' edit.
                If BaseDocument.StoredInDb = True AndAlso BaseDocument.IsDraftOrDeleted = False Then
                    .CommandText = "asp_editFARest"
                Else
                    ' For example, an unsaved purchase document runs asp_addFARest, while an
                    ' unsaved StartDate document runs asp_editFARest.
                    If mDocType = DocumentType.FAPUR_PurchaseDoc OrElse mDocType = DocumentType.FAPPP_PurchasePuttingDoc Then
                        .CommandText = "asp_addFARest"
                    Else
                        .CommandText = "asp_editFARest"
                    End If
                End If

                ' The command runs only once, so every parameter is added together with its value.
                .Parameters.Add("@InvNumID", SqlDbType.Int).Value = intInvNumID
                ' SmallDateTime only holds dates from 1900-01-01 to 2079-06-06. An unset Date
                ' (0001-01-01) in any date argument makes the call fail.
                .Parameters.Add("@MoveLastDate", SqlDbType.SmallDateTime).Value = MoveLastDate
                ' State is a one-character code sent as Char(1).
                .Parameters.Add("@State", SqlDbType.Char, 1).Value = State
                .Parameters.Add("@Depart", SqlDbType.NChar, 3).Value = Department
                .Parameters.Add("@EmplIDResp", SqlDbType.Int).Value = intEmplIDResp
                .Parameters.Add("@BalAcc", SqlDbType.NVarChar, 12).Value = BalSyntAccount
                .Parameters.Add("@DepAcc", SqlDbType.NVarChar, 12).Value = DepSyntAccount
                .Parameters.Add("@ExpAcc", SqlDbType.NVarChar, 12).Value = ExpSyntAccount
                .Parameters.Add("@DefIncBalAcc", SqlDbType.NVarChar, 12).Value = DefIncBalSyntAccount
                .Parameters.Add("@DefIncDepAcc", SqlDbType.NVarChar, 12).Value = DefIncDepSyntAccount
                .Parameters.Add("@DefIncExpAcc", SqlDbType.NVarChar, 12).Value = DefIncExpSyntAccount
                .Parameters.Add("@FinCalcLastDate", SqlDbType.SmallDateTime).Value = FinCalcLastDate
                ' Each Sum argument is sent as the procedure's matching Rem parameter, so
                ' FinBalSum becomes @FinBalRem and FinDepSum becomes @FinDepRem.
                .Parameters.Add("@FinBalRem", SqlDbType.Money).Value = FinBalSum
                .Parameters.Add("@FinIsDepreciate", SqlDbType.Bit).Value = FinIsDepreciate
                .Parameters.Add("@FinLiqRem", SqlDbType.Money).Value = FinLiqSum
                .Parameters.Add("@FinUsefulLife", SqlDbType.SmallInt).Value = FinUsefulLife
                .Parameters.Add("@FinDepRem", SqlDbType.Money).Value = FinDepSum
                .Parameters.Add("@TaxCalcLastDate", SqlDbType.SmallDateTime).Value = TaxCalcLastDate
                .Parameters.Add("@TaxBalRem", SqlDbType.Money).Value = TaxBalSum
                .Parameters.Add("@TaxIsDepreciate", SqlDbType.Bit).Value = TaxIsDepreciate
                .Parameters.Add("@TaxLiqRem", SqlDbType.Money).Value = TaxLiqSum
                .Parameters.Add("@TaxUsefulLife", SqlDbType.SmallInt).Value = TaxUsefulLife
                .Parameters.Add("@TaxDepRem", SqlDbType.Money).Value = TaxDepSum

                .Parameters.Add("@DefIncCalcLastDate", SqlDbType.SmallDateTime).Value = DefIncCalcLastDate
                .Parameters.Add("@DefIncBalRem", SqlDbType.Money).Value = DefIncBalSum
                .Parameters.Add("@DefIncIsDepreciate", SqlDbType.Bit).Value = DefIncIsDepreciate
                .Parameters.Add("@DefIncUsefulLife", SqlDbType.SmallInt).Value = DefIncUsefulLife
                .Parameters.Add("@DefIncDepRem", SqlDbType.Money).Value = DefIncDepSum

                ' With CommandType StoredProcedure, SqlClient binds parameters by name, so these
                ' trailing values need not follow the procedure's parameter order.
                .Parameters.Add("@AMTLastDate", SqlDbType.SmallDateTime).Value = AMTLastDate
                .Parameters.Add("@FinFullDepRem", SqlDbType.Money).Value = FinFullDepSum
                .Parameters.Add("@TaxFullDepRem", SqlDbType.Money).Value = TaxFullDepSum
                .Parameters.Add("@DefIncFullDepRem", SqlDbType.Money).Value = DefIncFullDepSum

                .Parameters.Add("@Status", SqlDbType.Int).Direction = System.Data.ParameterDirection.Output


                .ExecuteNonQuery()
                ' An output parameter the procedure leaves unset comes back as DBNull, and CInt
                ' would then throw InvalidCastException.
                Dim mStatus As Integer = CInt(.Parameters("@Status").Value)

                ' Status 2 from the procedure is raised as a duplicate-code error naming the
                ' InvNumID. Other status values are not checked.
                If mStatus = 2 Then
                    Throw New QuataVik.Core.ASException(String.Format(QuataVik.Core.Resources.RowWithCodeAlreadyExists,
                                                                     intInvNumID.ToString,
                                                                     QuataVik.Accountant.BusinessObjects.Resources.Resources.FAFixedAsset))
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Writes the balance of one asset for the financial and tax tracks only.
    ''' </summary>
    Protected Friend Sub UpdateFARest(ByVal intInvNumID As Integer, ByVal MoveLastDate As Date,
                                      ByVal State As String, ByVal Department As String, ByVal intEmplIDResp As Integer,
                                      ByVal BalSyntAccount As String, ByVal DepSyntAccount As String, ByVal ExpSyntAccount As String,
                                      ByVal FinCalcLastDate As Date, ByVal FinBalSum As Decimal,
                                      ByVal FinIsDepreciate As Boolean, ByVal FinLiqSum As Decimal,
                                      ByVal FinUsefulLife As Int16, ByVal FinDepSum As Decimal,
                                      ByVal TaxCalcLastDate As Date, ByVal TaxBalSum As Decimal,
                                      ByVal TaxIsDepreciate As Boolean, ByVal TaxLiqSum As Decimal,
                                      ByVal TaxUsefulLife As Int16, ByVal TaxDepSum As Decimal, ByVal AMTLastDate As Date,
                                      ByVal FinFullDepSum As Decimal, ByVal TaxFullDepSum As Decimal)

        Using com As New SqlCommand
            With com
                .Connection = BOS.Connection
                .CommandType = System.Data.CommandType.StoredProcedure
                ' Same procedure choice as UpdateFARestNew.
                If BaseDocument.StoredInDb = True AndAlso BaseDocument.IsDraftOrDeleted = False Then
                    .CommandText = "asp_editFARest"
                Else
                    If mDocType = DocumentType.FAPUR_PurchaseDoc OrElse mDocType = DocumentType.FAPPP_PurchasePuttingDoc Then
                        .CommandText = "asp_addFARest"
                    Else
                        .CommandText = "asp_editFARest"
                    End If
                End If

                ' Unlike UpdateFARestNew, no deferred-income values or dates are sent to the
                ' same procedures.
                .Parameters.Add("@InvNumID", SqlDbType.Int).Value = intInvNumID
                .Parameters.Add("@MoveLastDate", SqlDbType.SmallDateTime).Value = MoveLastDate
                .Parameters.Add("@State", SqlDbType.Char, 1).Value = State
                .Parameters.Add("@Depart", SqlDbType.NChar, 3).Value = Department
                .Parameters.Add("@EmplIDResp", SqlDbType.Int).Value = intEmplIDResp
                .Parameters.Add("@BalAcc", SqlDbType.NVarChar, 12).Value = BalSyntAccount
                .Parameters.Add("@DepAcc", SqlDbType.NVarChar, 12).Value = DepSyntAccount
                .Parameters.Add("@ExpAcc", SqlDbType.NVarChar, 12).Value = ExpSyntAccount
                .Parameters.Add("@FinCalcLastDate", SqlDbType.SmallDateTime).Value = FinCalcLastDate
                .Parameters.Add("@FinBalRem", SqlDbType.Money).Value = FinBalSum
                .Parameters.Add("@FinIsDepreciate", SqlDbType.Bit).Value = FinIsDepreciate
                .Parameters.Add("@FinLiqRem", SqlDbType.Money).Value = FinLiqSum
                .Parameters.Add("@FinUsefulLife", SqlDbType.SmallInt).Value = FinUsefulLife
                .Parameters.Add("@FinDepRem", SqlDbType.Money).Value = FinDepSum
                .Parameters.Add("@TaxCalcLastDate", SqlDbType.SmallDateTime).Value = TaxCalcLastDate
                .Parameters.Add("@TaxBalRem", SqlDbType.Money).Value = TaxBalSum
                .Parameters.Add("@TaxIsDepreciate", SqlDbType.Bit).Value = TaxIsDepreciate
                .Parameters.Add("@TaxLiqRem", SqlDbType.Money).Value = TaxLiqSum
                .Parameters.Add("@TaxUsefulLife", SqlDbType.SmallInt).Value = TaxUsefulLife
                .Parameters.Add("@TaxDepRem", SqlDbType.Money).Value = TaxDepSum
                .Parameters.Add("@AMTLastDate", SqlDbType.SmallDateTime).Value = AMTLastDate
                .Parameters.Add("@FinFullDepRem", SqlDbType.Money).Value = FinFullDepSum
                .Parameters.Add("@TaxFullDepRem", SqlDbType.Money).Value = TaxFullDepSum
                .Parameters.Add("@Status", SqlDbType.Int).Direction = System.Data.ParameterDirection.Output


                .ExecuteNonQuery()
                Dim mStatus As Integer = CInt(.Parameters("@Status").Value)

                ' Status 2 is reported as a duplicate asset. Any other status lets the call
                ' return normally.
                If mStatus = 2 Then
                    Throw New QuataVik.Core.ASException(String.Format(QuataVik.Core.Resources.RowWithCodeAlreadyExists,
                                                                     intInvNumID.ToString,
                                                                     QuataVik.Accountant.BusinessObjects.Resources.Resources.FAFixedAsset))
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' intInvNumID -1 means the whole document. Any other value limits the line deletes to that
    ''' one asset.
    ''' </summary>
    Protected Friend Sub DeleteTrans(ByVal IsFullDelete As Boolean, Optional ByVal intInvNumID As Integer = -1)
        ' Set True by whichever delete branch runs, and it gates the operation delete at the end.
        Dim mNoTransactions As Boolean = False
        ' Posted documents always clear move, calc and AMT lines for each operation, whatever
        ' IsFullDelete is.
        If BaseDocument.IsDraftOrDeleted = False Then
            mNoTransactions = True
            Using com As New SqlCommand
                With com
                    .Connection = BOS.Connection
                    .CommandType = System.Data.CommandType.StoredProcedure
                    ' @OpID is refreshed for each operation. @InvNumID is attached only for a
                    ' single-asset delete, so the ByOpID procedures get no @InvNumID parameter.
                    .Parameters.Add("@OpID", SqlDbType.BigInt)
                    If intInvNumID <> -1 Then
                        .Parameters.Add("@InvNumID", SqlDbType.Int).Value = intInvNumID
                    End If
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = System.Data.ParameterDirection.Output
                    ' Deleting Move, Calc and Expenses
                    For Each FAOper As FAOperationRow In FAOperList
                        ' Example: DeleteTrans(True) uses the three ByOpID procedures.
                        ' DeleteTrans(False, 42) uses the ByInvNumID procedures for asset 42 in
                        ' every operation.
                        If intInvNumID = -1 Then
                            .CommandText = "asp_deleteFAMoveListByOpID"
                        Else
                            .CommandText = "asp_deleteFAMoveListByInvNumID"
                        End If
                        ' The same @OpID value serves all three deletes below. Only
                        ' CommandText changes between them.
                        .Parameters("@OpID").Value = FAOper.OpID
                        .ExecuteNonQuery()
                        If intInvNumID = -1 Then
                            .CommandText = "asp_deleteFACalcListByOpID"
                        Else
                            .CommandText = "asp_deleteFACalcListByInvNumID"
                        End If
                        ' Only CommandText changes for the calc delete, so @InvNumID stays
                        ' attached whenever it was added above.
                        .ExecuteNonQuery()
                        If intInvNumID = -1 Then
                            .CommandText = "asp_deleteFAAMTListByOpID"
                        Else
                            .CommandText = "asp_deleteFAAMTListByInvNumID"
                        End If
                        .ExecuteNonQuery()
                    Next
                End With
            End Using
        Else
            ' VB evaluates AndAlso before OrElse, and this branch only runs for drafts, so
            ' draft rows are deleted when IsFullDelete is set or when a single asset is given.
            ' A non-full delete of the whole draft does nothing here, and the operation rows
            ' below are then kept too.
            If BaseDocument.IsDraftOrDeleted = True AndAlso IsFullDelete = True OrElse intInvNumID <> -1 Then
                mNoTransactions = True
                Using com As New SqlCommand
                    With com
                        .Connection = BOS.Connection
                        .CommandType = System.Data.CommandType.StoredProcedure
                        .Parameters.Add("@OpID", SqlDbType.BigInt)
                        If intInvNumID <> -1 Then
                            .Parameters.Add("@InvNumID", SqlDbType.Int).Value = intInvNumID
                        End If
                        .Parameters.Add("@RowCount", SqlDbType.Int).Direction = System.Data.ParameterDirection.Output
                        ' deleting Calc, Expenses, Move
                        If mDocType <> DocumentType.FAAMT_AmortisationDoc Then
                            If mDocType = DocumentType.FASTR_StartDateDoc Then
                                If intInvNumID = -1 Then
                                    .CommandText = "asp_deleteFADraftCalcListByOpID"
                                Else
                                    .CommandText = "asp_deleteFADraftCalcListByInvNumID"
                                End If
                            Else
                                ' Movement-type drafts delete their draft move lines here, by
                                ' operation or by asset.
                                If BOS.CS.IsFixedAssetsMovementTypeOfDocument(mDocType) Then
                                    If intInvNumID = -1 Then
                                        .CommandText = "asp_deleteFADraftMoveListByOpID"
                                    Else
                                        .CommandText = "asp_deleteFADraftMoveListByInvNumID"
                                    End If
                                Else
                                    ' The 5Docs delete is picked for non-movement,
                                    ' non-start-date drafts even when an InvNumID is given.
                                    ' The @InvNumID parameter is still attached in that case.
                                    .CommandText = "asp_deleteFADraft5DocsByOpID"
                                End If
                            End If
                            For Each FAOper As FAOperationRow In FAOperList
                                .Parameters("@OpID").Value = FAOper.OpID
                                .ExecuteNonQuery()
                            Next
                        End If
                        ' Purchase drafts also have their draft move lines deleted here, in
                        ' addition to whatever the block above removed.
                        If mDocType = DocumentType.FAPUR_PurchaseDoc OrElse mDocType = DocumentType.FAPPP_PurchasePuttingDoc Then
                            ' For a purchase draft this runs after the block above, whichever
                            ' procedure that block chose.
                            If intInvNumID = -1 Then
                                .CommandText = "asp_deleteFADraftMoveListByOpID"
                            Else
                                .CommandText = "asp_deleteFADraftMoveListByInvNumID"
                            End If
                            For Each FAOper As FAOperationRow In FAOperList
                                .Parameters("@OpID").Value = FAOper.OpID
                                .ExecuteNonQuery()
                            Next
                        End If
                        ' The draft AMT delete runs for every draft document type, after the
                        ' calc and move deletes.
                        If intInvNumID = -1 Then
                            .CommandText = "asp_deleteFADraftAMTListByOpID"
                        Else
                            .CommandText = "asp_deleteFADraftAMTListByInvNumID"
                        End If
                        For Each FAOper As FAOperationRow In FAOperList
                            .Parameters("@OpID").Value = FAOper.OpID
                            .ExecuteNonQuery()
                        Next

                    End With
                End Using
            End If
        End If
        ' Operation rows are deleted only for a whole-document delete, and only if one of the
        ' branches above ran. A single-asset delete never removes the operation.
        If intInvNumID = -1 Then
            If mNoTransactions = True Then
                Using com As New SqlCommand
                    With com
                        .Connection = BOS.Connection
                        .CommandType = System.Data.CommandType.StoredProcedure
                        ' Operations are deleted after their lines, in FAOperList order, each
                        ' matched by the document's @ISN and its own @OpID.
                        .CommandText = "asp_deleteFAOperation"
                        .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                        .Parameters.Add("@OpID", SqlDbType.BigInt)
                        .Parameters.Add("@RowCount", SqlDbType.Int).Direction = System.Data.ParameterDirection.Output
                        For Each FAOper As FAOperationRow In FAOperList
                            .Parameters("@OpID").Value = FAOper.OpID
                            .ExecuteNonQuery()
                            ' RowCount 0 means the operation row was not found under this ISN
                            ' and OpID. The delete stops with RowChangedWhenDeleted, and rows
                            ' already deleted before this point are not restored here.
                            If CType(.Parameters("@RowCount").Value, Integer) = 0 Then
                                Throw New QuataVik.Core.ASException(QuataVik.Core.Resources.RowChangedWhenDeleted)
                            End If
                        Next
                    End With
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' Inserts draft move lines for one operation. Unlike posted move lines, this also stores
    ''' the three depreciation flags.
    ''' </summary>
    Protected Friend Sub AddFADraftMoveRow(ByVal OpID As Int64, ByVal mFAMoveRows As List(Of FAMOV_Movement.FAMoveSpecificationRow))
        Using com As New SqlCommand
            With com
                .Connection = BOS.Connection
                .CommandType = System.Data.CommandType.StoredProcedure
                .CommandText = "asp_addFADraftMoveList"
                .Parameters.Add("@OpID", SqlDbType.BigInt).Value = OpID
                .Parameters.Add("@InvNumID", SqlDbType.Int)
                .Parameters.Add("@RowNum", SqlDbType.Int)
                .Parameters.Add("@BalAcc", SqlDbType.NVarChar, 12)
                .Parameters.Add("@DepAcc", SqlDbType.NVarChar, 12)
                .Parameters.Add("@ExpAcc", SqlDbType.NVarChar, 12)
                .Parameters.Add("@DefIncBalAcc", SqlDbType.NVarChar, 12)
                .Parameters.Add("@DefIncDepAcc", SqlDbType.NVarChar, 12)
                .Parameters.Add("@DefIncExpAcc", SqlDbType.NVarChar, 12)
                ' The three flags are what the general draft move load reads back from
                ' fFINISDEPRECIATE, fTAXISDEPRECIATE and fDEFINCISDEPRECIATE.
                .Parameters.Add("@FinIsDepreciate", SqlDbType.Bit)
                .Parameters.Add("@TaxIsDepreciate", SqlDbType.Bit)
                .Parameters.Add("@DefIncIsDepreciate", SqlDbType.Bit)
                ' RowNum counts every row from 0, with no grouping by asset as in
                ' AddFACalcRow.
                Dim mRowIndex As Integer = -1
                For Each FAMove As FAMOV_Movement.FAMoveSpecificationRow In mFAMoveRows
                    mRowIndex = mRowIndex + 1
                    .Parameters("@InvNumID").Value = FAMove.InvNumID
                    .Parameters("@RowNum").Value = mRowIndex
                    .Parameters("@BalAcc").Value = FAMove.BalSyntAccount
                    .Parameters("@DepAcc").Value = FAMove.DepSyntAccount
                    .Parameters("@ExpAcc").Value = FAMove.ExpSyntAccount
                    .Parameters("@DefIncBalAcc").Value = FAMove.DefIncBalSyntAccount
                    .Parameters("@DefIncDepAcc").Value = FAMove.DefIncDepSyntAccount
                    .Parameters("@DefIncExpAcc").Value = FAMove.DefIncExpSyntAccount
                    .Parameters("@FinIsDepreciate").Value = FAMove.FinIsDepreciate
                    .Parameters("@TaxIsDepreciate").Value = FAMove.TaxIsDepreciate
                    .Parameters("@DefIncIsDepreciate").Value = FAMove.DefIncIsDepreciate
                    .ExecuteNonQuery()
                Next
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Inserts draft calc lines for one operation. Only flags, useful life and liquidation sums
    ''' are stored, not balances.
    ''' </summary>
    Protected Friend Sub AddFADraftCalcRow(ByVal OpID As Int64, ByVal mFACalcRows As List(Of FACalcRow))
        Using com As New SqlCommand
            With com
                .Connection = BOS.Connection
                .CommandType = System.Data.CommandType.StoredProcedure
                .CommandText = "asp_addFADraftCalcList"
                .Parameters.Add("@OpID", SqlDbType.BigInt).Value = OpID
                .Parameters.Add("@InvNumID", SqlDbType.Int)
                .Parameters.Add("@RowNum", SqlDbType.Int)
                .Parameters.Add("@FinIsDepreciate", SqlDbType.Bit)
                .Parameters.Add("@FinUsefulLife", SqlDbType.SmallInt)
                ' Liquidation sums go as Money for Fin and Tax. The DefInc track has no
                ' liquidation sum to send.
                .Parameters.Add("@FinLiqSum", SqlDbType.Money)
                .Parameters.Add("@TaxIsDepreciate", SqlDbType.Bit)
                .Parameters.Add("@TaxUsefulLife", SqlDbType.SmallInt)
                .Parameters.Add("@TaxLiqSum", SqlDbType.Money)
                .Parameters.Add("@DefIncIsDepreciate", SqlDbType.Bit)
                .Parameters.Add("@DefIncUsefulLife", SqlDbType.SmallInt)
                ' RowNum is the list position, counted from 0. The OpID argument applies to
                ' every row.
                Dim mRowIndex As Integer = -1
                For Each FACalc As FACalcRow In mFACalcRows
                    mRowIndex = mRowIndex + 1
                    ' InvNumID is taken from each row with no grouping, so two consecutive rows
                    ' for asset 7 go out with RowNums 0 and 1.
                    .Parameters("@InvNumID").Value = FACalc.InvNumID
                    .Parameters("@RowNum").Value = mRowIndex
                    .Parameters("@FinIsDepreciate").Value = FACalc.FinIsDepreciate
                    .Parameters("@FinUsefulLife").Value = FACalc.FinUslLife
                    .Parameters("@FinLiqSum").Value = FACalc.FinLiqSum
                    .Parameters("@TaxIsDepreciate").Value = FACalc.TaxIsDepreciate
                    .Parameters("@TaxUsefulLife").Value = FACalc.TaxUslLife
                    .Parameters("@TaxLiqSum").Value = FACalc.TaxLiqSum
                    .Parameters("@DefIncIsDepreciate").Value = FACalc.DefIncIsDepreciate
                    .Parameters("@DefIncUsefulLife").Value = FACalc.DefIncUslLife
                    .ExecuteNonQuery()
                Next
            End With
        End Using
    End Sub

    ''' <summary>
    ''' This takes the amortisation document's specification rows, not FAAMTRow. Only accounts
    ''' are stored for draft AMT lines.
    ''' </summary>
    Protected Friend Sub AddFADraftAMTRow(ByVal OpID As Int64, ByVal mFAAMTRows As List(Of FAAMT_Amortisation.FAAmortSpecificationRow))
        Using com As New SqlCommand
            With com
                .Connection = BOS.Connection
                .CommandType = System.Data.CommandType.StoredProcedure
                .CommandText = "asp_addFADraftAMTList"
                .Parameters.Add("@OpID", SqlDbType.BigInt).Value = OpID
                .Parameters.Add("@InvNumID", SqlDbType.Int)
                .Parameters.Add("@RowNum", SqlDbType.Int)
                .Parameters.Add("@ExpAcc", SqlDbType.NVarChar, 12)
                .Parameters.Add("@DefIncExpAcc", SqlDbType.NVarChar, 12)
                ' RowNum is the list position counted from 0, as in AddFADraftMoveRow, so a
                ' repeated asset gets a new number each time.
                Dim mRowIndex As Integer = -1
                For Each FAAMT As FAAMT_Amortisation.FAAmortSpecificationRow In mFAAMTRows
                    mRowIndex = mRowIndex + 1
                    .Parameters("@InvNumID").Value = FAAMT.InvNumID
                    .Parameters("@RowNum").Value = mRowIndex
                    .Parameters("@ExpAcc").Value = FAAMT.ExpSyntAccount
                    .Parameters("@DefIncExpAcc").Value = FAAMT.DefIncExpSyntAccount
                    .ExecuteNonQuery()
                Next
            End With
        End Using
    End Sub

    ''' <summary>
    ''' This writes the single calc row that Load reads back from asp_LoadFADraft5Docs. The
    ''' plain Fin, Tax and DefInc fields go into the New-prefixed parameters.
    ''' </summary>
    Protected Friend Sub AddFADraftREC_RVL_PRT_PUR_PPPRow(ByVal OpID As Int64, ByVal mFACalcRow As FACalcRow)
        Using com As New SqlCommand
            ' The command runs once, so its parameters are added with their values directly in the
            ' With block below.
            com.Connection = BOS.Connection
            com.CommandType = System.Data.CommandType.StoredProcedure
            com.CommandText = "asp_addFADraft5Docs"
            With com.Parameters
                .Add("@OpID", SqlDbType.BigInt).Value = OpID
                ' No @RowNum is sent. Load gives the row RowNum 0 when it reads it back.
                .Add("@InvNumID", SqlDbType.Int).Value = mFACalcRow.InvNumID
                ' FinBalSum goes out as @FinNewBalSum. The same plain-to-New mapping applies to
                ' each track's balance, flag and useful life, and to the liquidation sum for Fin
                ' and Tax.
                .Add("@FinNewBalSum", SqlDbType.Money).Value = mFACalcRow.FinBalSum
                .Add("@FinNewIsDepreciate", SqlDbType.Bit).Value = mFACalcRow.FinIsDepreciate
                .Add("@FinNewUsefulLife", SqlDbType.SmallInt).Value = mFACalcRow.FinUslLife
                .Add("@FinNewLiqSum", SqlDbType.Money).Value = mFACalcRow.FinLiqSum
                ' FinNewDepSum, TaxNewDepSum and DefIncNewDepSum are the only New fields on
                ' FACalcRow. The other values come from the ordinary fields.
                .Add("@FinNewDepSum", SqlDbType.Money).Value = mFACalcRow.FinNewDepSum
                .Add("@TaxNewBalSum", SqlDbType.Money).Value = mFACalcRow.TaxBalSum
                .Add("@TaxNewIsDepreciate", SqlDbType.Bit).Value = mFACalcRow.TaxIsDepreciate
                .Add("@TaxNewUsefulLife", SqlDbType.SmallInt).Value = mFACalcRow.TaxUslLife
                .Add("@TaxNewLiqSum", SqlDbType.Money).Value = mFACalcRow.TaxLiqSum
                .Add("@TaxNewDepSum", SqlDbType.Money).Value = mFACalcRow.TaxNewDepSum
                .Add("@DefIncNewBalSum", SqlDbType.Money).Value = mFACalcRow.DefIncBalSum
                .Add("@DefIncNewIsDepreciate", SqlDbType.Bit).Value = mFACalcRow.DefIncIsDepreciate
                .Add("@DefIncNewUsefulLife", SqlDbType.SmallInt).Value = mFACalcRow.DefIncUslLife
                .Add("@DefIncNewDepSum", SqlDbType.Money).Value = mFACalcRow.DefIncNewDepSum
            End With
            ' No status is returned, so a failure shows up only as a SqlException.
            com.ExecuteNonQuery()
        End Using
    End Sub
#End Region


End Class
