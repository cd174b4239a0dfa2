' Base class for accounting documents that keeps one row of the DOCUMENTS table in step with its
' fields, writes an audit trail to DOCUMENTSLOG and coordinates ledger entries and the module
' engines. Load reads the row by ISN, parses the body text through the derived class's ParseBody
' and reloads the stored ledger entry list. Store validates, settles EntryState and writes ledger
' entries, calls the InnerStore hook, writes log rows, then inserts through AddDoc or updates
' through EditDoc. DeleteDoc unwinds engine transactions and entries before either removing the
' row and its log or marking it deleted. The TS byte array carries the row timestamp between
' calls, and EditDoc, UpdateTimeStamp and both delete commands send it back so a row changed by
' another session is refused.
Option Strict On
Option Explicit On

Imports QuataVik.Core
Imports QuataVik.Core.MetaData
Imports QuataVik.Accountant.BusinessObjects.Engines
Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Exchange

''' <summary>
''' Derived classes implement FillBody and ParseBody and may override InnerStore,
''' GenerateSystemEntries, Clone and the code and identifier conversion hooks; the load, store and
''' delete sequence and the shared columns live here.
''' </summary>
Public MustInherit Class Document
    Inherits AccountantPersistableObject

    ''' <summary>
    ''' Column positions in the Load query, looked up once per process by CalculateOrdinals and
    ''' shared by every instance; they stay valid only while the Load query keeps the same select
    ''' list.
    ''' </summary>
    Private Shared fDATEOrdinal As Integer
    Private Shared fDOCNUMOrdinal As Integer
    Private Shared fCurrOrdinal As Integer
    Private Shared fSUMMOrdinal As Integer
    Private Shared fCOMMENTOrdinal As Integer
    Private Shared fPARTNAMEOrdinal As Integer
    Private Shared fBASEISNOrdinal As Integer
    Private Shared fORDERNUMOrdinal As Integer
    Private Shared fDOCSTATEOrdinal As Integer
    Private Shared fPARTIDOrdinal As Integer
    Private Shared fCRPARTIDOrdinal As Integer
    Private Shared fMTIDOrdinal As Integer
    Private Shared fExportedTypeOrdinal As Integer
    Private Shared fInvoiceNumberOrdinal As Integer
    Private Shared fInvoiceDateOrdinal As Integer
    Private Shared fEntryStateOrdinal As Integer
    Private Shared fEMPLIDRESPINOrdinal As Integer
    Private Shared fEMPLIDRESPOUTOrdinal As Integer
    Private Shared fVATTYPEOrdinal As Integer
    Private Shared fSPECOrdinal As Integer
    Private Shared fTSOrdinal As Integer
    Private Shared fBODYOrdinal As Integer
    Private Shared fEXTBODYOrdinal As Integer
    Private Shared fETLSTATEOrdinal As Integer

    ''' <summary>
    ''' Guards CalculateOrdinals so the lookups run on the first successful Load only.
    ''' </summary>
    Private Shared IsOrdinalCalculated As Boolean = False

    ''' <summary>
    ''' User written with the row and with every log entry; taken from BOS at construction and
    ''' changeable later only through OverWriteUserID_OnlyForConvert.
    ''' </summary>
    Private mUserID As Short

    ''' <summary>
    ''' Row key: a fresh GUID for a new document, replaced by Load or OverWriteISN_OnlyForConvert;
    ''' every insert, update, log row and delete in this class uses it.
    ''' </summary>
    Private mInnerDocISN As Guid

    ''' <summary>
    ''' Sent to a 13-character parameter; Store rejects a blank value for types that require a
    ''' number and checks duplicates for the types listed in IsDocNumberUnique.
    ''' </summary>
    Public Property DocNum As String = ""

    ''' <summary>
    ''' Defaults to BOS.NCC in the constructor and is overwritten by Load.
    ''' </summary>
    Public Property CurrCode As String

    Public Property Summ As Decimal = 0D

    Public Property PartnerName As String = ""

    Public Property DocDate As Date

    Public Property Comment As String = ""

    ''' <summary>
    ''' Guid.Empty means no base document; AddDoc and EditDoc write it as NULL and Load maps NULL
    ''' back to Guid.Empty.
    ''' </summary>
    Public Property BaseISN As Guid

    ''' <summary>
    ''' AddDoc and EditDoc replace it from GetDocOrderNum for all but MT, QW and fixed-asset types,
    ''' which keep whatever value was assigned.
    ''' </summary>
    Public Property DocOrderNum As Integer


    Public Property PartnerID As Integer = -1

    ''' <summary>
    ''' Stored inside the body text by CommonFillBody rather than as columns, and checked against
    ''' the cache in Store when not blank.
    ''' </summary>
    Public Property AnalyticGroup1 As String = ""
    Public Property AnalyticGroup2 As String = ""

    Public Property CrPartnerID As Integer = -1
    Public Property MTID As Integer = -1
    Public Property ExportedType As String = ""
    Public Property InvoiceNumber As String = ""
    ''' <summary>
    ''' Nothing is written as NULL; Load leaves the property unchanged when the column is NULL.
    ''' </summary>
    Public Property InvoiceDate As Date?

    ''' <summary>
    ''' Recomputed by Store from the entry list and the store request, and moved from
    ''' SystemGenerated_Processed to SystemGenerated_Draft on a soft delete.
    ''' </summary>
    Public EntryState As EntryStates = EntryStates.None

    Public Property EmplIDRespIn As Integer = -1
    ''' <summary>
    ''' Single character sent to a one-character parameter; the constructor sets it to "0", "1" or a
    ''' caller-supplied value, and Load overwrites it.
    ''' </summary>
    Public Property ETLState As String = "0"

    Public Property EmplIDRespOut As Integer = -1

    ''' <summary>
    ''' Each engine is created lazily by its property below and only for document types that belong
    ''' to that module.
    ''' </summary>
    Private mMTEngine As MTEngine
    Private mQWEngine As QWEngine
    Private mFAEngine As FAEngine
    Private mWGEngine As WGEngine

    ''' <summary>
    ''' For MTInvoiceRetailDoc this holds the in-memory code, which Load and
    ''' ConvertVATTypeForInvoiceRetail translate from and to the stored code; other types store it
    ''' unchanged.
    ''' </summary>
    Public Property VATType As String = ""

    Public Property SpecField As String = ""

    'We store the entries in 2 different cases 1 - when we store document and 2 - when we manualy add, edit,remove entries 
    Private GLEntriesList As List(Of EntriesEngine.EntriesRow)
    ''' <summary>
    ''' Raised by SetNewEntryList; while True the next Store writes GLEntriesList through an
    ''' EntriesEngine and then lowers the flag.
    ''' </summary>
    Private MustStoreGLEntries As Boolean

    ''' <summary>
    ''' Set by Load and after each successful Store. EditDoc and Store compare it with DocDate to decide on a new order number
    ''' and on the DateChange log row.
    ''' </summary>
    Public Property OldDocDate As Date

    ''' <summary>
    ''' Number of analytic group codes carried in the body: 0 skips both, 2 writes both, and any
    ''' other nonzero value writes AnalyticGroup1 only.
    ''' </summary>
    Public ParamAnalyticsCount As Integer
    ''' <summary>
    ''' When False, Store skips the working-period check on DocDate; DeleteDoc still checks the
    ''' period outside convert mode.
    ''' </summary>
    Public CheckDates As Boolean = True

    ' Use this flag only for checking when we crete new document or we modify existent document otherwise use other flag which check when we delete document
    Protected Property StateNewOrDraftOrDeleted As Boolean
    ''' <summary>
    ''' Starts an unsaved document with a fresh ISN, an empty entry list, no base document and
    ''' currency BOS.NCC; analytics are switched off in convert mode or when bAllowAnalytics is
    ''' False.
    ''' </summary>
    Public Sub New(ByVal BOS As BusinessObjectsServer, Optional ByVal bAllowAnalytics As Boolean = True, Optional ETLExportValue As String = "")
        MyBase.New(BOS)

        CurrCode = BOS.NCC
        mUserID = BOS.UserId

        mInnerDocISN = System.Guid.NewGuid
        BaseISN = Guid.Empty
        MustStoreGLEntries = False
        GLEntriesList = New List(Of EntriesEngine.EntriesRow)

        If BOS.ConvertMode OrElse (Not bAllowAnalytics) Then
            ParamAnalyticsCount = 0
        Else
            ParamAnalyticsCount = BOS.Params.AnalyticsCount
        End If

        ' Example: outside convert mode with a blank ETLExportValue, a user whose
        ' ForETLExportDefaultValue is True and a DocType that takes part in ETL gets "1", and if
        ' either is False gets "0"; a non-blank ETLExportValue is used as given, and convert mode
        ' always gives "0".
        If BOS.ConvertMode Then
            ETLState = CStr(0)
        Else
            If String.IsNullOrWhiteSpace(ETLExportValue) Then
                ETLState = CStr(If(BOS.Params.ForETLExportDefaultValue(mUserID) AndAlso BOS.CS.DocTypeParticipateInETL(DocType), 1, 0))
            Else
                ETLState = ETLExportValue
            End If
        End If

        ' Returns Nothing in this class; overrides supply the definition that the extension code
        ' in AddDoc, EditDoc and Load works with.
        ExtensionDefinition = GetExtensionDefinition()
    End Sub

    ''' <summary>
    ''' Hook run by Store after entries are settled and before the log rows and the DOCUMENTS insert
    ''' or update; empty here.
    ''' </summary>
    Protected Overridable Sub InnerStore(ByVal sr As StoreRequest)

    End Sub

    '#region Document body logic begin
    Protected MustOverride Sub FillBody(ByVal writer As DocumentBodyWriter)
    ''' <summary>
    ''' FillBody and ParseBody must use matching keys, because Body carries only what both sides
    ''' write and read; CommonFillBody and CommonParseBody handle the analytic groups.
    ''' </summary>
    Protected MustOverride Sub ParseBody(ByVal reader As DocumentBodyReader)

    <SuppressIllegalCharsRemoval()>
    Public Property Body As String
        Get
            ' Each read rebuilds the text from the current fields, so FillBody runs on every use
            ' of the getter, once per AddDoc or EditDoc call.
            Dim bw = New DocumentBodyWriter()
            FillBody(bw)
            Return bw.Body
        End Get
        Set(value As String)
            ' Assigning parses the text straight into the fields through ParseBody; the raw string
            ' is not kept.
            Dim br = New DocumentBodyReader(value)
            ParseBody(br)
        End Set
    End Property

    Protected Overridable Function GetExtensionDefinition() As DocumentExtensionDefinition
        Return Nothing
    End Function

    Public ReadOnly Property IsMTDocument() As Boolean
        Get
            Return modDocs.IsMTDocument(DocType)
        End Get
    End Property

    Public ReadOnly Property IsSalaryDocument() As Boolean
        Get
            Return modDocs.IsSalaryDocument(DocType)
        End Get
    End Property

    Public ReadOnly Property IsHRDocument() As Boolean
        Get
            Return modDocs.IsHRDocument(DocType)
        End Get
    End Property

    Public ReadOnly Property IsQWDocument() As Boolean
        Get
            Return modDocs.IsQWDocument(DocType)
        End Get
    End Property

    Public ReadOnly Property IsFixedAssetsDocument() As Boolean
        Get
            Return modDocs.IsFixedAssetsDocument(DocType)
        End Get
    End Property

    Public ReadOnly Property IsMTPartyDoc() As Boolean
        Get
            Return modDocs.IsMTPartyDoc(DocType)
        End Get
    End Property

    Public ReadOnly Property IsQWPartyDoc As Boolean
        Get
            Return modDocs.IsQWPartyDoc(DocType)
        End Get
    End Property

    Protected ReadOnly Property MTEngine() As MTEngine
        Get
            ' Returns Nothing when the document is not an MT type; otherwise the engine is built
            ' once and reused.
            If IsMTDocument AndAlso mMTEngine Is Nothing Then
                mMTEngine = New MTEngine(BOS, Me)
            End If
            Return mMTEngine
        End Get
    End Property

    Protected ReadOnly Property QWEngine() As QWEngine
        Get
            If IsQWDocument AndAlso mQWEngine Is Nothing Then
                mQWEngine = New QWEngine(BOS, Me)
            End If
            Return mQWEngine
        End Get
    End Property

    Protected ReadOnly Property FAEngine() As FAEngine
        Get
            If IsFixedAssetsDocument AndAlso mFAEngine Is Nothing Then
                mFAEngine = New FAEngine(BOS, Me)
            End If
            Return mFAEngine
        End Get
    End Property


    Protected ReadOnly Property WGEngine() As WGEngine
        Get
            ' One engine serves both salary and HR documents.
            If IsSalaryDocument OrElse IsHRDocument Then
                If mWGEngine Is Nothing Then
                    mWGEngine = New WGEngine(BOS, Me)
                End If
            End If
            Return mWGEngine
        End Get
    End Property

    ''' <summary>
    ''' Lets DeleteDoc send QWExploitDoc to the QW branch, where MT transactions are removed as well
    ''' as QW ones.
    ''' </summary>
    Private ReadOnly Property IsMTDocButNotQWExploitDoc As Boolean
        Get
            Return IsMTDocument AndAlso DocType <> DocumentType.QWExploitDoc
        End Get
    End Property

    ''' <summary>
    ''' Types whose number Store checks for duplicates before saving.
    ''' </summary>
    Private ReadOnly Property IsDocNumberUnique As Boolean
        Get
            Return CShort(DocType).Inlist(3S, 4S, 2S, 5S, 20S, 72S)
        End Get
    End Property

    ''' <summary>
    ''' True for every type not listed and not MTInvoiceUnitGEDoc; Store then rejects a blank
    ''' DocNum.
    ''' </summary>
    Private ReadOnly Property IsDocNumRequired As Boolean
        Get
            Return Not CShort(DocType).Inlist(1S, 9S, 81S, 14S,
                                              51S, 52S, 53S, 54S, 55S, 56S, 57S, 58S, 59S,
                                              31S, 32S, 33S, 34S, 35S, 36S, 37S, 38S, 39S, 40S, 41S, 42S,
                                              18S, 90S, 92S, 91S, 50S) _
                                              AndAlso DocType <> DocumentType.MTInvoiceUnitGEDoc
        End Get
    End Property

    ''' <summary>
    ''' Same value DocISN returns; it changes when Load runs.
    ''' </summary>
    Public ReadOnly Property ISN As System.Guid
        Get
            Return mInnerDocISN
        End Get
    End Property

    Public Overrides Function DocISN() As System.Guid
        Return ISN
    End Function

    ''' <summary>
    ''' Resolves each column name once; later calls return at once, even from other instances, so
    ''' the names here must match the aliases in the Load query.
    ''' </summary>
    Private Shared Sub CalculateOrdinals(ByVal reader As SqlDataReader)
        If Not IsOrdinalCalculated Then
            With reader
                fDATEOrdinal = .GetOrdinal("fDATE")
                fDOCNUMOrdinal = .GetOrdinal("fDOCNUM")
                fORDERNUMOrdinal = .GetOrdinal("fORDERNUM")
                fCurrOrdinal = .GetOrdinal("fCUR")
                fSUMMOrdinal = .GetOrdinal("fSUMM")
                fCOMMENTOrdinal = .GetOrdinal("fCOMMENT")
                fPARTNAMEOrdinal = .GetOrdinal("fPARTNAME")
                fBASEISNOrdinal = .GetOrdinal("fBASEISN")
                fDOCSTATEOrdinal = .GetOrdinal("fDOCSTATE")
                fPARTIDOrdinal = .GetOrdinal("fPARTID")
                fCRPARTIDOrdinal = .GetOrdinal("fCRPARTID")
                fMTIDOrdinal = .GetOrdinal("fMTID")
                fExportedTypeOrdinal = .GetOrdinal("fEXPTYPE")
                fInvoiceNumberOrdinal = .GetOrdinal("fINVN")
                fInvoiceDateOrdinal = .GetOrdinal("fINVDATE")
                fEntryStateOrdinal = .GetOrdinal("fENTRYSTATE")
                fEMPLIDRESPINOrdinal = .GetOrdinal("fEMPLIDRESPIN")
                fEMPLIDRESPOUTOrdinal = .GetOrdinal("fEMPLIDRESPOUT")
                fVATTYPEOrdinal = .GetOrdinal("fVATTYPE")
                fSPECOrdinal = .GetOrdinal("fSPEC")
                fTSOrdinal = .GetOrdinal("fTS")
                fBODYOrdinal = .GetOrdinal("fBODY")
                fEXTBODYOrdinal = .GetOrdinal("ExtensionBody")
                fETLSTATEOrdinal = .GetOrdinal("fETLSTATE")
                IsOrdinalCalculated = True
            End With
        End If
    End Sub


    ''' <summary>
    ''' Replaces every column field with the stored row, parses the body and, outside convert mode,
    ''' converts identifiers to codes and reloads the ledger entry list; throws InvalidDocISN when
    ''' no row has that key.
    ''' </summary>
    Public Overridable Sub Load(ByVal mISN As System.Guid)
        Dim bodyText = ""
        Using com As New SqlCommand
            com.Connection = BOS.Connection
            com.CommandText = _
            " SELECT   fDATE, fDOCNUM, fCUR, fSUMM, fCOMMENT " & _
                    ", fPARTNAME, fORDERNUM " & _
                    ", fBASEISN, fDOCSTATE " & _
                    ", fPARTID, fCRPARTID, fMTID " & _
                    ", fEXPTYPE, fINVN, fINVDATE " & _
                    ", fENTRYSTATE " & _
                    ", fEMPLIDRESPIN, fEMPLIDRESPOUT " & _
                    ", fVATTYPE, fSPEC, fTS, fBODY " & _
                    ", isnull(fEXTBODY, '') as ExtensionBody" & vbCrLf & _
                    ", fETLSTATE " & _
            " FROM DOCUMENTS" & _
            " WHERE fISN = @ISN "

            With com.Parameters
                .Add("@ISN", SqlDbType.UniqueIdentifier).Value = mISN
            End With

            ' SequentialAccess requires columns to be read in ascending select-list order; the
            ' reads below follow that order, so a new column must go into the query and be read at
            ' the matching point.
            Using reader As SqlDataReader = com.ExecuteReader(CommandBehavior.SequentialAccess)
                With reader
                    If .Read() Then
                        CalculateOrdinals(reader)
                        DocDate = .GetDateTime(fDATEOrdinal)
                        ' Baseline for the date-change checks in EditDoc and Store.
                        OldDocDate = DocDate
                        DocNum = .GetString(fDOCNUMOrdinal)
                        CurrCode = .GetString(fCurrOrdinal)
                        Summ = .GetDecimal(fSUMMOrdinal)
                        Comment = .GetString(fCOMMENTOrdinal)
                        PartnerName = .GetString(fPARTNAMEOrdinal)
                        DocOrderNum = .GetInt32(fORDERNUMOrdinal)
                        If .IsDBNull(fBASEISNOrdinal) Then
                            BaseISN = Guid.Empty
                        Else
                            BaseISN = .GetGuid(fBASEISNOrdinal)
                        End If

                        ChangeState(.GetByte(fDOCSTATEOrdinal))

                        PartnerID = .GetInt32(fPARTIDOrdinal)
                        CrPartnerID = .GetInt32(fCRPARTIDOrdinal)
                        MTID = .GetInt32(fMTIDOrdinal)
                        ExportedType = .GetString(fExportedTypeOrdinal)
                        InvoiceNumber = .GetString(fInvoiceNumberOrdinal)
                        If Not .IsDBNull(fInvoiceDateOrdinal) Then
                            InvoiceDate = .GetDateTime(fInvoiceDateOrdinal)
                        End If
                        EntryState = CType(.GetByte(fEntryStateOrdinal), EntryStates)
                        EmplIDRespIn = .GetInt32(fEMPLIDRESPINOrdinal)
                        EmplIDRespOut = .GetInt32(fEMPLIDRESPOUTOrdinal)

                        VATType = .GetString(fVATTYPEOrdinal)

                        ' Stored retail code to in-memory code: "5" becomes "1", "3" becomes "2",
                        ' anything else "3". ConvertVATTypeForInvoiceRetail maps back "1" to "5",
                        ' "2" to "3" and "3" to "4", so a row stored with "4" loads as "3" and
                        ' saves again as "4".
                        Dim storedVATType As String = VATType
                        If DocType = DocumentType.MTInvoiceRetailDoc Then
                            Select Case storedVATType
                                Case "5"
                                    VATType = "1"
                                Case "3"
                                    VATType = "2"
                                Case Else
                                    VATType = "3"
                            End Select
                        End If

                        SpecField = .GetString(fSPECOrdinal)
                        ' Copies 8 bytes into the existing TS array, so TS must already hold at
                        ' least 8 bytes; the value goes back with EditDoc and the delete commands
                        ' to detect concurrent changes.
                        .GetBytes(fTSOrdinal, 0, Me.TS, 0, 8)
                        StoredInDb = True
                        mInnerDocISN = mISN

                        ' The body is captured as text here but parsed only after the reader is
                        ' closed.
                        bodyText = SettingsHelper.ColumnToString(reader, fBODYOrdinal)
                        ' The query turns a NULL extension into an empty string, so GetString
                        ' never meets NULL here.
                        If HasExtension Then
                            Extension.LoadFromXML(.GetString(fEXTBODYOrdinal))
                        End If
                        ETLState = .GetString(fETLSTATEOrdinal)
                    Else
                        Throw New ASException(QuataVik.Core.Resources.InvalidDocISN)
                    End If
                End With
            End Using
            ' Parsed outside the reader's Using block, so ParseBody overrides run with no open
            ' reader on the shared connection.
            Body = bodyText
        End Using

        If Not BOS.ConvertMode Then
            Try
                ' A failure is rethrown as ASException carrying only the message, except for
                ' deleted documents, where it is ignored.
                GettingCodesFromIdentifiers()
            Catch ex As Exception
                If Not IsDeleted Then
                    Throw New ASException(ex.Message)
                End If
            End Try
            ' A fresh list from the database replaces any entries added before Load;
            ' MustStoreGLEntries keeps its value.
            GLEntriesList = New EntriesEngine(BOS, Me, False).GetStoredEntriesList()

        End If

    End Sub

    ''' <summary>
    ''' Inserts the row through asp_addDocument with Draft or Saved from the request, then keeps the
    ''' returned timestamp and marks the document stored.
    ''' </summary>
    Private Sub AddDoc(ByVal sr As StoreRequest)
        Using com As New SqlCommand
            With com
                .Connection = BOS.Connection
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_addDocument"

                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mInnerDocISN
                .Parameters.Add("@DocType", SqlDbType.TinyInt).Value = DocType

                .Parameters.Add("@DocState", SqlDbType.TinyInt).Value = If(sr.MakeDraft, DocumentState.Draft, DocumentState.Saved)

                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = DocDate
                .Parameters.Add("@DocNum", SqlDbType.NVarChar, 13).Value = DocNum
                .Parameters.Add("@PartName", SqlDbType.NVarChar, 50).Value = PartnerName
                .Parameters.Add("@Curr", SqlDbType.NChar, 3).Value = CurrCode
                .Parameters.Add("@Summ", SqlDbType.Money).Value = Summ
                .Parameters.Add("@Comment", SqlDbType.NVarChar, 255).Value = Comment
                With .Parameters.Add("@BaseISN", SqlDbType.UniqueIdentifier)
                    If BaseISN = System.Guid.Empty Then
                        .Value = DBNull.Value
                    Else
                        .Value = BaseISN
                    End If
                End With
                ' New documents of types other than MT, QW and fixed assets always take a fresh
                ' order number for DocDate.
                If (Not IsMTDocument()) AndAlso (Not IsQWDocument()) AndAlso (Not IsFixedAssetsDocument()) Then
                    DocOrderNum = GetDocOrderNum()
                End If
                .Parameters.Add("@OrderNum", SqlDbType.Int).Value = DocOrderNum

                .Parameters.Add("@UserId", SqlDbType.SmallInt).Value = mUserID
                .Parameters.Add("@PartID", SqlDbType.Int).Value = PartnerID
                .Parameters.Add("@CrPartID", SqlDbType.Int).Value = CrPartnerID
                .Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
                .Parameters.Add("@ExpType", SqlDbType.Char, 1).Value = ExportedType
                .Parameters.Add("@InvN", SqlDbType.NVarChar, 20).Value = InvoiceNumber
                With .Parameters.Add("@InvDate", SqlDbType.SmallDateTime)
                    If Not InvoiceDate.HasValue Then
                        .Value = DBNull.Value
                    Else
                        .Value = InvoiceDate
                    End If
                End With
                .Parameters.Add("@EntryState", SqlDbType.TinyInt).Value = EntryState
                .Parameters.Add("@EmplIDRespIn", SqlDbType.Int).Value = EmplIDRespIn
                .Parameters.Add("@EmplIDRespOut", SqlDbType.Int).Value = EmplIDRespOut
                ' Retail invoices send the translated stored code rather than VATType itself.
                .Parameters.Add("@VATType", SqlDbType.Char, 1).Value = ConvertVATTypeForInvoiceRetail()
                .Parameters.Add("@Spec", SqlDbType.NVarChar, 100).Value = SpecField
                .Parameters.Add("@ETLState", SqlDbType.Char, 1).Value = ETLState
                ' Reading Body here runs FillBody; AddWithValue lets the parameter type follow the
                ' string.
                .Parameters.AddWithValue("@BODY", Body)
                With .Parameters.Add("@EXTBODY", SqlDbType.NVarChar, 3000)
                    If HasExtension Then
                        ' Validation runs before the insert, so an exception from the extension
                        ' leaves no row written.
                        Extension.ValidateAndCalculate(Me, BOS, sr)
                        .Value = Extension.ToXML
                    Else
                        .Value = DBNull.Value
                    End If
                End With

                ' Output timestamp of the new row, kept in TS for the next EditDoc,
                ' UpdateTimeStamp or delete.
                .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Direction = ParameterDirection.Output

                .ExecuteNonQuery()

                Me.TS = CType(.Parameters("@TS").Value, Byte())
                Me.StoredInDb = True
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Updates the row through asp_editDocument, sending the timestamp read earlier; the procedure
    ''' reports zero rows when the stored timestamp differs, and that becomes a DocChanged error.
    ''' </summary>
    Private Sub EditDoc(ByVal sr As StoreRequest)
        Using com As New SqlCommand
            With com
                .Connection = BOS.Connection
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_editDocument"

                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mInnerDocISN
                .Parameters.Add("@DocType", SqlDbType.TinyInt).Value = DocType

                .Parameters.Add("@DocState", SqlDbType.TinyInt).Value = If(sr.MakeDraft, DocumentState.Draft, DocumentState.Saved)

                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = DocDate
                .Parameters.Add("@DocNum", SqlDbType.NVarChar, 13).Value = DocNum

                ' The order number is recalculated only when the date moved; Store resets
                ' OldDocDate after this call, so the comparison still sees the loaded date.
                ' Example: a non-MT document loaded on one day and redated to the next gets a new
                ' order number for the new date.
                If (Not IsMTDocument()) AndAlso (Not IsQWDocument()) AndAlso (Not IsFixedAssetsDocument()) AndAlso Date.Compare(OldDocDate, DocDate) <> 0 Then
                    DocOrderNum = GetDocOrderNum()
                End If
                .Parameters.Add("@OrderNum", SqlDbType.Int).Value = DocOrderNum

                .Parameters.Add("@PartName", SqlDbType.NVarChar, 50).Value = PartnerName
                .Parameters.Add("@Curr", SqlDbType.NChar, 3).Value = CurrCode
                .Parameters.Add("@Summ", SqlDbType.Money).Value = Summ
                .Parameters.Add("@Comment", SqlDbType.NVarChar, 255).Value = Comment

                With .Parameters.Add("@BaseISN", SqlDbType.UniqueIdentifier)
                    If BaseISN = System.Guid.Empty Then
                        .Value = DBNull.Value
                    Else
                        .Value = BaseISN
                    End If
                End With

                .Parameters.Add("@UserId", SqlDbType.SmallInt).Value = mUserID
                .Parameters.Add("@PartID", SqlDbType.Int).Value = PartnerID
                .Parameters.Add("@CrPartID", SqlDbType.Int).Value = CrPartnerID
                .Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
                .Parameters.Add("@ExpType", SqlDbType.Char, 1).Value = ExportedType
                .Parameters.Add("@InvN", SqlDbType.NVarChar, 20).Value = InvoiceNumber
                With .Parameters.Add("@InvDate", SqlDbType.SmallDateTime)
                    If Not InvoiceDate.HasValue Then
                        .Value = DBNull.Value
                    Else
                        .Value = InvoiceDate
                    End If
                End With
                .Parameters.Add("@EntryState", SqlDbType.TinyInt).Value = EntryState
                .Parameters.Add("@EmplIDRespIn", SqlDbType.Int).Value = EmplIDRespIn
                .Parameters.Add("@EmplIDRespOut", SqlDbType.Int).Value = EmplIDRespOut

                .Parameters.Add("@VATType", SqlDbType.Char, 1).Value = ConvertVATTypeForInvoiceRetail()

                .Parameters.Add("@Spec", SqlDbType.NVarChar, 100).Value = SpecField
                .Parameters.Add("@ETLState", SqlDbType.Char, 1).Value = ETLState

                .Parameters.AddWithValue("@BODY", Body)
                With .Parameters.Add("@EXTBODY", SqlDbType.NVarChar, 3000)
                    If HasExtension Then
                        Extension.ValidateAndCalculate(Me, BOS, sr)
                        .Value = Extension.ToXML
                    Else
                        .Value = DBNull.Value
                    End If
                End With

                .Parameters.Add("@TSI", SqlDbType.VarBinary, 8).Value = TS
                .Parameters.Add("@TSO", SqlDbType.VarBinary, 8).Direction = ParameterDirection.Output

                .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output

                .ExecuteNonQuery()

                ' Zero rows means the row changed or vanished since TS was read; the exception
                ' leaves TS as it was.
                If CInt(.Parameters("@RowCount").Value) = 0 Then
                    Throw New ASException(QuataVik.Core.Resources.DocChanged)
                End If

                ' The new timestamp replaces TS so the next edit or delete matches the row just
                ' written.
                TS = CType(.Parameters("@TSO").Value, Byte())
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Only MTInvoiceRetailDoc codes are translated; for every other type VATType is returned
    ''' unchanged.
    ''' </summary>
    Private Function ConvertVATTypeForInvoiceRetail() As String
        Dim VATTypeDB As String = VATType
        If DocType = DocumentType.MTInvoiceRetailDoc Then
            If VATType = "1" Then
                VATTypeDB = "5"
            ElseIf VATType = "2" Then
                VATTypeDB = "3"
            Else
                VATTypeDB = "4"
            End If
        End If
        Return VATTypeDB
    End Function

#Region "WriteToLog"
    ''' <summary>
    ''' Logs with the document's current draft state; Store calls WriteToLogInner directly with the
    ''' requested state, because the in-memory state changes only at the end of Store.
    ''' </summary>
    Public Sub WriteToLog(ByVal Op As DocumentLogOp, ByVal LogComment As String, Optional ByVal IsUpdateChangeDateOfDocument As Boolean = False)
        WriteToLogInner(IsDraft, Op, LogComment, IsUpdateChangeDateOfDocument)
    End Sub

    ''' <summary>
    ''' Inserts one DOCUMENTSLOG row for the current ISN and user; when asked, the same command is
    ''' then reused to set fCHANGEDATE on the document row to the server time.
    ''' </summary>
    Private Sub WriteToLogInner(ByVal IsStoreAsDraft As Boolean, ByVal Op As DocumentLogOp, ByVal LogComment As String, Optional ByVal IsUpdateChangeDateOfDocument As Boolean = False)
        Using com As New SqlCommand
            With com
                .Connection = BOS.Connection
                .CommandText = _
                "INSERT INTO " & _
                "    DOCUMENTSLOG(fISN, fUSERID, fSTATE, fOP, fCOMMENT, fCOMPNAME) " & _
                "          VALUES(@ISN, @USERID, @STATE, @OP, @COMMENT, @COMPNAME) "

                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mInnerDocISN
                .Parameters.Add("@OP", SqlDbType.TinyInt).Value = Op
                ' Deleted operations always log the Deleted state; other operations log Draft or
                ' Saved according to IsStoreAsDraft.
                With .Parameters.Add("@STATE", SqlDbType.TinyInt)
                    If Op = DocumentLogOp.Deleted Then
                        .Value = DocumentState.Deleted
                    Else
                        .Value = If(IsStoreAsDraft, DocumentState.Draft, DocumentState.Saved)
                    End If
                End With
                With .Parameters.Add("@COMPNAME", SqlDbType.NVarChar, 32)
                    Dim computerName = ""
                    ' A failure reading the machine name is ignored and an empty name is logged.
                    Try
                        computerName = System.Environment.MachineName
                    Catch ex As Exception
                    End Try
                    .Value = computerName
                End With
                With .Parameters.Add("@COMMENT", SqlDbType.NVarChar, 255)
                    ' Blank or whitespace comments are stored as NULL.
                    If String.IsNullOrWhiteSpace(LogComment) Then
                        .Value = DBNull.Value
                    Else
                        .Value = LogComment
                    End If
                End With
                .Parameters.Add("@USERID", SqlDbType.SmallInt).Value = Me.mUserID
                .ExecuteNonQuery()
                ' The insert's parameters stay on the command, so the update reuses @ISN; this
                ' update does not compare TS.
                If IsUpdateChangeDateOfDocument Then
                    .CommandText = " UPDATE DOCUMENTS " & _
                        " SET fCHANGEDATE = getdate()" & _
                        " WHERE fISN = @ISN "
                    .ExecuteNonQuery()
                End If
            End With
        End Using
    End Sub
#End Region

#Region "Entries Handling"
    ''' <summary>
    ''' Returns the list itself, not a copy, so changes made by callers are what the next Store
    ''' writes.
    ''' </summary>
    Public ReadOnly Property GetStoredEntriesList As List(Of EntriesEngine.EntriesRow)
        Get
            Return GLEntriesList
        End Get
    End Property

    ''' <summary>
    ''' Starts a replacement set of entries; call it before AddNewEntry, because only this method
    ''' raises MustStoreGLEntries and without it added rows are not written.
    ''' </summary>
    Public Sub SetNewEntryList()
        MustStoreGLEntries = True
        GLEntriesList.Clear()
    End Sub

    Public Sub AddNewEntry(ByVal EntryRow As EntriesEngine.EntriesRow)
        GLEntriesList.Add(EntryRow)
    End Sub

#End Region ' Entries Handling

    ''' <summary>
    ''' Asks asp_getDocMaxOrderNum for the value for DocDate and returns it unchanged; AddDoc and
    ''' EditDoc assign it to DocOrderNum.
    ''' </summary>
    Public Function GetDocOrderNum() As Integer
        Dim MaxOrderNum As Integer
        Using com As New SqlCommand
            With com
                .Connection = BOS.Connection
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_getDocMaxOrderNum"
                With .Parameters
                    .Add("@Date", SqlDbType.SmallDateTime).Value = DocDate
                    .Add("@MaxOrderNum", SqlDbType.Int).Direction = ParameterDirection.Output
                End With
                .ExecuteNonQuery()
                MaxOrderNum = CInt(.Parameters("@MaxOrderNum").Value)
            End With
        End Using
        Return MaxOrderNum
    End Function

    ''' <summary>
    ''' Runs in fixed order: validation, ledger entries and EntryState, InnerStore, log rows, then
    ''' the insert or update, and finally the in-memory state and OldDocDate. Convert mode skips
    ''' validation and entry writing and only infers EntryState.
    ''' </summary>
    Public Overrides Sub Store(ByVal sr As StoreRequest)
        ' Outside convert mode a blank required number or an analytic group code missing from the
        ' cache stops the store before anything is written.
        If Not BOS.ConvertMode Then
            If IsDocNumRequired AndAlso String.IsNullOrWhiteSpace(DocNum) Then
                Throw New ASException(Resources.Resources.ValidateEmptyDocNum)
            End If

            If Not String.IsNullOrWhiteSpace(AnalyticGroup1) _
                    AndAlso BOS.Cache.AnalyticGroup1.GetAnalyticGroup1ByCode(AnalyticGroup1, True) Is Nothing Then
                Throw New ASException(String.Format(Resources.Resources.MissingFromAnalyticGroupDirectory,
                                                    AnalyticGroup1, Resources.Resources.AnalyticGroup1), NameOf(AnalyticGroup1))
            End If
            If Not String.IsNullOrWhiteSpace(AnalyticGroup2) Then
                If BOS.Cache.AnalyticGroup2.GetAnalyticGroup2ByCode(AnalyticGroup2, True) Is Nothing Then
                    Throw New ASException(String.Format(Resources.Resources.MissingFromAnalyticGroupDirectory,
                                                        AnalyticGroup2, Resources.Resources.AnalyticGroup2), NameOf(AnalyticGroup2))
                End If
            End If
        End If


        ' Period, demo and duplicate checks and entry writing are skipped in convert mode and for
        ' MemOrderDoc in the upgrade case tested here.
        If Not BOS.ConvertMode AndAlso Not (BOS.UpgradeMode AndAlso CShort(BOS.CoreParams.DBVersion) = 605 AndAlso DocType = DocumentType.MemOrderDoc) Then
            ' The demo limit is checked only for documents not yet in the database.
            If Not StoredInDb Then
                BOS.CS.CheckForDemo(CommonConst.DemoCheck.Docs)
            End If

            If CheckDates Then BOS.CS.CheckWorkingPeriod(DocDate, True, Nothing)

            If IsDocNumberUnique Then
                ' Within the two codes tested here, CashInDoc and CashOutDoc supply their cash
                ' desk to narrow the duplicate search; the current ISN is passed so the document
                ' does not match itself.
                If CInt(DocType).Inlist(3, 4) Then
                    Dim CashDesk As String = ""
                    If DocType = DocumentType.CashInDoc Then
                        CashDesk = (CType(Me, CashIn)).CashDesk
                    ElseIf DocType = DocumentType.CashOutDoc Then
                        CashDesk = (CType(Me, CashOut)).CashDesk
                    End If

                    If BOS.CS.ExistsCashDeskDocByNumber(DocType, DocNum, DocDate, CashDesk, mInnerDocISN) Then
                        Throw New ASException(String.Format(Resources.Resources.ValidateDocNAlreadyExist,
                                                            DocNum.Trim(), modDocs.DecodeDocType(DocType, True)), NameOf(DocNum))
                    End If
                Else
                    If BOS.CS.ExistsDocByNumber(DocType, DocNum, DocDate, mInnerDocISN) Then
                        Throw New ASException(String.Format(Resources.Resources.ValidateDocNAlreadyExist, DocNum.Trim(), modDocs.DecodeDocType(DocType, True)), NameOf(DocNum))
                    End If
                End If

            End If

            ' Runs after all checks and before any entry is written.
            GettingIdentifiersFromCodes()

            If MustStoreGLEntries Then
                Dim Engine = New EntriesEngine(BOS, Me, True)
                ' Entries are dated with DocDate unless a payment document carries a different
                ' TransDate.
                Engine.Date = DocDate

                If DocType = DocumentType.PayOrdDoc Then
                    Dim PayOrdDoc = CType(Me, PayOrd)
                    If PayOrdDoc.TransDate IsNot Nothing AndAlso PayOrdDoc.TransDate <> DocDate Then
                        Engine.Date = PayOrdDoc.TransDate.Value
                    End If
                ElseIf DocType = DocumentType.WG_PaymentDoc OrElse DocType = DocumentType.WG_PaymentsFromAccDoc Then
                    Dim PayOrdDoc = CType(Me, WG_ConstFeeHold)
                    If PayOrdDoc.TransDate IsNot Nothing AndAlso PayOrdDoc.TransDate <> DocDate Then
                        Engine.Date = PayOrdDoc.TransDate.Value
                    End If
                End If
                Dim WasGLEntriesChanged As Boolean = False
                ' With no rows EntryState becomes SystemGenerated_Draft only for a draft store in
                ' regenerate mode, otherwise None; the engine is then stored with no rows added.
                If GLEntriesList.Count = 0 Then
                    If sr.StoreMode = StoreMode.WithRegenerateSystemEntriesOrDeleteEntries AndAlso sr.MakeDraft Then
                        EntryState = EntryStates.SystemGenerated_Draft
                    Else
                        EntryState = EntryStates.None
                    End If
                Else
                    ' The first row decides the state. Example: system-generated rows stored as
                    ' draft give SystemGenerated_Draft when RegenerateEntries is set or None
                    ' otherwise, are not handed to the engine, and the list is cleared; any other
                    ' case adds every row and sets SystemGenerated_Processed or ManualEdited.
                    Dim IsFirstEntrySystemGenerated As Boolean = GLEntriesList(0).IsSystemGenerated
                    If IsFirstEntrySystemGenerated AndAlso sr.MakeDraft Then
                        EntryState = If(sr.RegenerateEntries, EntryStates.SystemGenerated_Draft, EntryStates.None)
                        WasGLEntriesChanged = True
                    Else
                        EntryState = If(IsFirstEntrySystemGenerated, EntryStates.SystemGenerated_Processed, EntryStates.ManualEdited)

                        For Each Entry In GLEntriesList
                            Engine.AddEntry(Entry)
                        Next
                    End If
                End If
                ' Engine.Store runs in every branch, including those that added no rows.
                Engine.Store(sr.MakeDraft, False, False)

                'DRFT or system generated
                If WasGLEntriesChanged Then
                    GLEntriesList.Clear()
                End If

                MustStoreGLEntries = False
            End If
            ' Stores an engine opened with False and no rows added, then resets EntryState and the
            ' list; it runs after the block above, so it decides the result when both apply.
            If sr.DeleteEntries Then
                Dim Engine = New EntriesEngine(BOS, Me, False)
                Engine.Store(sr.MakeDraft, False, False)

                EntryState = EntryStates.None
                GLEntriesList.Clear()
            End If
        Else
            ' Convert mode writes no entries and only infers EntryState for non-draft documents
            ' that can have entries: MemOrderDoc is ManualEdited, the listed codes are
            ' SystemGenerated_Processed, and other types become ManualEdited only when stored
            ' entries exist; otherwise EntryState keeps its value.
            If Not sr.MakeDraft AndAlso Not BOS.CS.IsDocumentCannotCreateAnyEntries(DocType) Then
                If DocType = DocumentType.MemOrderDoc Then
                    EntryState = EntryStates.ManualEdited
                ElseIf CShort(DocType).Inlist(9S, 24S, 23S, 25S) Then

                    EntryState = EntryStates.SystemGenerated_Processed
                Else
                    Dim entriesList As List(Of EntriesEngine.EntriesRow) = (New EntriesEngine(BOS, Me, False)).GetStoredEntriesList()
                    If entriesList.Count <> 0 Then EntryState = EntryStates.ManualEdited
                End If

            End If
        End If


        ' Runs whether the document is new or existing, before any log row or DOCUMENTS write.
        InnerStore(sr)

        ' Existing rows get one main log row, chosen by the first matching condition below, plus a
        ' DateChanged row when the date moved, then EditDoc. Example: outside convert and upgrade
        ' mode, a saved document stored as draft with no data change and another store mode logs
        ' MadeDraft.
        If StoredInDb Then
            If BOS.ConvertMode Then
                WriteToLogInner(sr.MakeDraft, DocumentLogOp.Converted, sr.DocLogComment)
            ElseIf BOS.UpgradeMode Then
                ' The upgrade log comment starts with the database version plus one.
                WriteToLogInner(sr.MakeDraft, DocumentLogOp.VersionUpgraded, CStr(BOS.CoreParams.DBVersion + 1) & " " & sr.DocLogComment)
            ElseIf sr.IsDataChanged Then
                WriteToLogInner(sr.MakeDraft, DocumentLogOp.Edited, sr.DocLogComment)
            ElseIf sr.StoreMode = StoreMode.WithRegenerateSystemEntriesOrDeleteEntries Then
                If sr.RegenerateEntries OrElse sr.IsImported Then
                    WriteToLogInner(sr.MakeDraft, DocumentLogOp.SystemEntriesGenerated, sr.DocLogComment)
                ElseIf sr.DeleteEntries Then
                    WriteToLogInner(sr.MakeDraft, DocumentLogOp.EntriesDeleted, sr.DocLogComment)
                Else
                    WriteToLogInner(sr.MakeDraft, DocumentLogOp.Edited, sr.DocLogComment)
                End If
            ElseIf sr.MakeDraft AndAlso (Not IsDraft) Then
                WriteToLogInner(sr.MakeDraft, DocumentLogOp.MadeDraft, sr.DocLogComment)
            ElseIf (Not sr.MakeDraft) AndAlso IsDraftOrDeleted Then
                WriteToLogInner(sr.MakeDraft, DocumentLogOp.Processed, sr.DocLogComment)
            Else
                WriteToLogInner(sr.MakeDraft, DocumentLogOp.Edited, sr.DocLogComment)
            End If

            If Date.Compare(OldDocDate, DocDate) <> 0 Then
                ' Written before OldDocDate is reset at the end of Store; the comment shows both
                ' dates in FormatDDMMYY form.
                WriteToLogInner(sr.MakeDraft, DocumentLogOp.DateChanged, OldDocDate.FormatDDMMYY() & " -> " & DocDate.FormatDDMMYY())
            End If

            EditDoc(sr)
        Else
            ' Log rows for a new document are written before AddDoc inserts it; imported documents
            ' get Imported and, with regenerated entries, SystemEntriesGenerated, others get
            ' Created, after a Converted or VersionUpgraded row in those modes.
            If BOS.ConvertMode Then
                WriteToLogInner(sr.MakeDraft, DocumentLogOp.Converted, sr.DocLogComment)
            ElseIf BOS.UpgradeMode Then
                WriteToLogInner(sr.MakeDraft, DocumentLogOp.VersionUpgraded, CStr(BOS.CoreParams.DBVersion + 1) & " " & sr.DocLogComment)
            End If

            If sr.IsImported Then
                WriteToLogInner(sr.MakeDraft, DocumentLogOp.Imported, sr.DocLogComment)
                If sr.RegenerateEntries Then
                    WriteToLogInner(sr.MakeDraft, DocumentLogOp.SystemEntriesGenerated, sr.DocLogComment)
                End If
            Else
                WriteToLogInner(sr.MakeDraft, DocumentLogOp.Created, sr.DocLogComment)
            End If
            AddDoc(sr)
        End If
        ' Reached only when every write succeeded; the new state and date become the baseline for
        ' the next Store.
        ChangeState(If(sr.MakeDraft, DocumentState.Draft, DocumentState.Saved))
        OldDocDate = DocDate
    End Sub


    ''' <summary>
    ''' Document cleanup runs before the base class Delete.
    ''' </summary>
    Public Overrides Sub Delete(Optional IsFullDelete As Boolean = False)
        DeleteDoc(IsFullDelete)
        MyBase.Delete(IsFullDelete)
    End Sub

    ''' <summary>
    ''' Outside convert mode checks the working period and refuses MT income or invoice documents
    ''' still referenced as a base; then unwinds engine transactions, stores the entry engine,
    ''' removes parties, and either deletes the row and its log or marks it deleted and logs that.
    ''' </summary>
    Private Sub DeleteDoc(Optional ByVal IsFullDelete As Boolean = False)
        If Not BOS.ConvertMode Then
            BOS.CS.CheckWorkingPeriod(DocDate, True, Nothing)

            If DocType = DocumentType.MTIncomeDoc AndAlso BOS.CS.ExistsDocByBaseISN(mInnerDocISN, mInnerDocISN, IsFullDelete) Then
                Throw New ASException(Resources.Resources.ExistDocByBaseISN)
            ElseIf DocType = DocumentType.MTInvoiceDoc AndAlso BOS.CS.ExistsDocByBaseISN(mInnerDocISN, mInnerDocISN, IsFullDelete) Then
                Throw New ASException(Resources.Resources.ExistMTReturnByBaseISN)
            End If
        End If

        ' Fixed-asset transactions are removed even for documents already in the Deleted state.
        If IsFixedAssetsDocument Then
            FAEngine.DeleteTrans(IsFullDelete, -1)
        End If

        ' Salary, HR, MT and QW steps are skipped for documents already in the Deleted state, so a
        ' full delete after a soft delete does not repeat them.
        If IsSalaryDocument AndAlso Not IsDeleted Then
            ' Salary types other than the two listed codes cannot be deleted while synthetic
            ' entries reference the document.
            If Not CShort(DocType).Inlist(57S, 58S) AndAlso BOS.CS.ExistsSyntEntriesByISN(mInnerDocISN) Then
                Throw New ASException(Resources.Resources.ValidateDeleteSalaryDoc)
            End If

            WGEngine.DeleteTrans(-1)

        End If

        If IsHRDocument AndAlso Not IsDeleted Then
            WGEngine.DeleteHRDocTrans()
        End If

        If Not IsDeleted Then
            If IsMTDocButNotQWExploitDoc Then
                MTEngine.DeleteTrans(False)
            ElseIf IsQWDocument Then
                ' QWExploitDoc removes its MT transactions as well as its QW ones.
                If DocType = DocumentType.QWExploitDoc Then
                    MTEngine.DeleteTrans(False)
                End If

                QWEngine.DeleteTrans(False)
            End If
        End If

        ' Runs for every document, before parties are removed and before the row itself changes.
        Dim Engine = New EntriesEngine(BOS, Me, False)
        Engine.Store(IsDraftOrDeleted, True, IsFullDelete)

        If Not IsDeleted Then
            If IsMTPartyDoc Then
                MTEngine.DeleteParty()
            ElseIf IsQWPartyDoc Then
                QWEngine.DeleteParty()
            End If
        End If

        ' A full delete removes the row through asp_deleteDoc, guarded by TS, then every log row
        ' of the ISN.
        If IsFullDelete Then
            Using com As New SqlCommand
                With com
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_deleteDoc"

                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mInnerDocISN
                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS

                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output

                    .ExecuteNonQuery()

                    ' Zero rows means the timestamp no longer matched or the row was gone.
                    If CInt(.Parameters("@RowCount").Value) = 0 Then
                        Throw New ASException(QuataVik.Core.Resources.RowChangedWhenDeleted)
                    End If
                End With
            End Using

            Using com As New SqlCommand()
                With com
                    .Connection = BOS.Connection
                    .CommandText = _
                    "DELETE FROM DOCUMENTSLOG" & _
                    " WHERE fISN = @ISN "
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mInnerDocISN
                    .ExecuteNonQuery()
                End With
            End Using

        Else


            ' A soft delete keeps the row, marks it deleted through the procedure, and is also
            ' guarded by TS.
            Using com As New SqlCommand()
                With com
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_UpdateDocStateToDeleted"

                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mInnerDocISN
                    ' Set entry state for deleting doc . for draft set draft entry state,  for new's doc must be draft state

                    If EntryState = EntryStates.SystemGenerated_Processed Then
                        EntryState = EntryStates.SystemGenerated_Draft
                    End If
                    .Parameters.Add("@EntryState", SqlDbType.TinyInt).Value = EntryState

                    .Parameters.Add("@UserID", SqlDbType.SmallInt).Value = mUserID
                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                    .ExecuteNonQuery()

                    If CInt(.Parameters("@RowCount").Value) = 0 Then
                        Throw New ASException(QuataVik.Core.Resources.RowChangedWhenDeleted)
                    End If
                End With
            End Using

            ' The log comment is the decoded state the document had before deletion, and
            ' fCHANGEDATE is updated.
            WriteToLog(DocumentLogOp.Deleted, DocumentStates.Decode(If(IsDraft, DocumentState.Draft, DocumentState.Saved)), True)
        End If
        ' Set on both paths once the database work has succeeded.
        ChangeState(DocumentState.Deleted)
    End Sub

    ''' <summary>
    ''' Called from derived FillBody implementations to write the analytic group codes as named body
    ''' values.
    ''' </summary>
    Protected Sub CommonFillBody(ByVal bodyWriter As DocumentBodyWriter)
        If ParamAnalyticsCount = 0 Then Exit Sub
        With bodyWriter
            .WriteString("AnalyticGroup1", AnalyticGroup1)
            If ParamAnalyticsCount = 2 Then
                .WriteString("AnalyticGroup2", AnalyticGroup2)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Reads back what CommonFillBody wrote; if ParamAnalyticsCount is lower when reading than when
    ''' writing, the unread group keeps its current value.
    ''' </summary>
    Protected Sub CommonParseBody(ByVal bodyReader As DocumentBodyReader)
        If ParamAnalyticsCount = 0 Then Exit Sub
        With bodyReader
            AnalyticGroup1 = .GetString("AnalyticGroup1")
            If ParamAnalyticsCount = 2 Then
                AnalyticGroup2 = .GetString("AnalyticGroup2")
            End If
        End With
    End Sub

    ''' <summary>
    ''' Load calls this after the body is parsed, outside convert mode.
    ''' </summary>
    Protected Overridable Sub GettingCodesFromIdentifiers()
        'do nothing in base class - for documents must be overridden
    End Sub

    ''' <summary>
    ''' Store calls this after its checks and before entries are written, only on the path where
    ''' those checks run.
    ''' </summary>
    Protected Overridable Sub GettingIdentifiersFromCodes()
        'do nothing in base class - for documents must be overridden
    End Sub

    ''' <summary>
    ''' The base version returns this same instance; overrides decide whether to copy.
    ''' </summary>
    Friend Overridable Function Clone() As Document
        Return Me
    End Function

    Public Function Decode(Optional ByVal LongName As Boolean = True) As String
        Return modDocs.DecodeDocType(DocType, LongName)
    End Function

    ''' <summary>
    ''' Returns Nothing here; overrides produce the rows.
    ''' </summary>
    Public Overridable Function GenerateSystemEntries() As List(Of EntriesEngine.EntriesRow)
        Return Nothing
    End Function

    ''' <summary>
    ''' Touches the row only when fTS still equals TS, throwing DocChanged if no row matched, then
    ''' reads the current fTS back into TS, so a store that changes no columns still claims the row
    ''' against concurrent edits.
    ''' </summary>
    Protected Sub UpdateTimeStamp()
        Using com As New SqlCommand
            With com
                .Connection = BOS.Connection
                .CommandText = " UPDATE DOCUMENTS " _
                    & " SET fDOCSTATE = fDOCSTATE " _
                    & " WHERE fISN = @ISN AND fTS = @TS "
                With .Parameters
                    .Add("@ISN", SqlDbType.UniqueIdentifier).Value = mInnerDocISN
                    .Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                End With

                If (.ExecuteNonQuery() = 0) Then
                    Throw New ASException(QuataVik.Core.Resources.DocChanged)
                End If
                .CommandText = _
                "SELECT fTS " + _
                "FROM DOCUMENTS " + _
                "WHERE fISN = @ISN "
                TS = CType(.ExecuteScalar, Byte())
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Reads the row's current fTS into a new 8-byte array without changing TS; throws
    ''' DocumentISNNotExist when the row is missing.
    ''' </summary>
    Public Overrides Function GetActualTS() As Byte()
        Dim tsBytes As Byte() = New Byte(7) {}
        Using com As New SqlCommand
            With com
                .Connection = BOS.Connection
                .CommandText = " SELECT fTS " _
                        & " FROM DOCUMENTS " _
                        & " WHERE fISN = @ISN "

                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mInnerDocISN

                Using reader As SqlDataReader = .ExecuteReader()
                    With reader
                        If (reader.Read()) Then
                            reader.GetBytes(.GetOrdinal("fTS"), 0, tsBytes, 0, 8)
                        Else
                            Throw New ASException(String.Format(QuataVik.Core.Resources.DocumentISNNotExist, mInnerDocISN.ToString()))
                        End If
                    End With
                End Using
            End With
        End Using
        Return tsBytes
    End Function

    ''' <summary>
    ''' None stores nothing and needs no check. TimeStamp claims the row through UpdateTimeStamp. Any other mode
    ''' returns False without touching the database.
    ''' </summary>
    Protected Function ProcessStoreMode(ByVal sr As StoreRequest) As Boolean
        If sr.StoreMode = StoreMode.None Then
            Return True
        ElseIf sr.StoreMode = StoreMode.TimeStamp Then
            ' Throws DocChanged when another session changed the row since TS was read.
            UpdateTimeStamp()
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Throws ForGenerateEntriesMustSaveDoc when regeneration is not allowed for drafts and the
    ''' document is unsaved, draft or deleted; every path that does not throw returns True.
    ''' </summary>
    Protected Function ValidateOnRegenerateSystemEntries(ByVal sr As StoreRequest) As Boolean
        If Not AllowRegenerateSystemEntriesWhenStoreAsDraft Then
            If (Not StoredInDb) OrElse IsDraftOrDeleted Then
                Throw New ASException(Resources.Resources.ForGenerateEntriesMustSaveDoc)
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns an empty list, never Nothing, unless EntryState is ManualEdited and stored entries
    ''' exist; then each stored row is copied field by field into a ManualEntryRow in list order.
    ''' </summary>
    Protected Friend Function GetManualEntriesList() As List(Of ManualEntryRow)
        Dim rez = New List(Of ManualEntryRow)
        If EntryState = EntryStates.ManualEdited AndAlso GetStoredEntriesList.Count > 0 Then
            For Each oldRow In GetStoredEntriesList
                Dim newRow = New ManualEntryRow
                newRow.SyntAccountCodeDb = oldRow.SyntAccountCodeDb
                newRow.PartnerCodeDb = oldRow.PartCodeDb
                newRow.Analytic1CodeDb = oldRow.Analytic1CodeDb
                newRow.Analytic2CodeDb = oldRow.Analytic2CodeDb
                newRow.CurrCodeDb = oldRow.CurrCodeDb
                newRow.SyntAccountCodeCr = oldRow.SyntAccountCodeCr
                newRow.PartnerCodeCr = oldRow.PartCodeCr
                newRow.Analytic1CodeCr = oldRow.Analytic1CodeCr
                newRow.Analytic2CodeCr = oldRow.Analytic2CodeCr
                newRow.CurrCodeCr = oldRow.CurrCodeCr
                newRow.AmountInCurr = oldRow.SummCurr
                newRow.AmountNCC = oldRow.SummNCC
                newRow.Comment = oldRow.Comment
                newRow.OP = oldRow.Op
                newRow.IsSystemGenerated = oldRow.IsSystemGenerated
                rez.Add(newRow)
            Next
        End If
        Return rez
    End Function

    ''' <summary>
    ''' Replaces the key used by every later insert, update, log row and delete command.
    ''' </summary>
    Protected Friend WriteOnly Property OverWriteISN_OnlyForConvert As Guid
        Set(value As Guid)
            mInnerDocISN = value
        End Set
    End Property

    ''' <summary>
    ''' Accepted only in convert or upgrade mode; otherwise throws ASException.
    ''' </summary>
    Protected Friend WriteOnly Property OverWriteUserID_OnlyForConvert As Short
        Set(value As Short)
            If (BOS.ConvertMode OrElse BOS.UpgradeMode) Then
                mUserID = value
            Else
                Throw New ASException("Not Implements OverWriteUserID")
            End If
        End Set
    End Property

End Class
