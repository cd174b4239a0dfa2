' Treats one FAINVNUM row as a Document. The row's own columns live in this class, while
' department, accounts and the Fin/Tax sums live in operation, movement, calc and AMT rows
' exchanged with FAEngine. Loading reads the row by code, ID or base GUID and, outside convert
' mode, copies those values out of the FAEngine lists, saving the accounts in the Old* fields.
' Store validates, then makes one pass per unit of Quantity: it rewrites the loaded rows or builds
' new PUR (and optional PIO) rows, writes FAINVNUM through stored procedures, pushes rows to
' FAEngine or to the draft tables, and calls the base Store. Deletion locks the number, checks for
' dependent stock-taking, invoice and draft rows, and re-stores the document as a draft unless the
' delete is full.
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports QuataVik.Core

Public Class InvNum
    Inherits Document

    ''' <summary>
    ''' -1 means no FAINVNUM row has been read or inserted yet. StoreToDraft looks the ID up by code
    ''' when it is 0 or less, and a duplicate-code insert sets it back to -1 before throwing.
    ''' </summary>
    Private _InvNumID As Integer = -1
    Private _InvNumCode As String = ""
    Private _Card As String = ""
    Private _Caption As String = ""
    Private _FullCaption As String = ""
    Private _Type As String = ""
    Private _Group As String = ""
    ''' <summary>
    ''' Defaults to "1" and is written as a one-character parameter. Clone does not copy it, so a
    ''' clone always starts with "1".
    ''' </summary>
    Private _FAPurchaseMode As String = "1"
    Private _Department As String = ""
    Private _ResponsePersonCode As String = ""
    Private _PartnerCode As String = ""
    Private _PartnerSyntAcc As String = ""
    Private _DateIn As Date
    Private _Maker As String = ""
    Private _MakeYear As Short
    Private _SerialNum As String = ""
    Private _Passport As String = ""
    Private _Brand As String = ""
    Private _Description As String = ""
    ''' <summary>
    ''' Receives the InvNumID of every unit written by Store, one per loop pass. Store appends
    ''' without clearing, so a second Store call on the same instance adds to the earlier IDs.
    ''' </summary>
    Private _ListOfInvNumID As New List(Of Integer)
    ''' <summary>
    ''' Holds the codes for a multi-unit purchase. Pass i of the Store loop, for i above 0, takes
    ''' entry i as InvNumCode, so entry 0 is not read and Quantity 3 needs at least three entries.
    ''' When the list is non-empty, FAGroupPurchaseValidate first rejects the batch if any listed
    ''' code already exists in FAINVNUM.
    ''' </summary>
    Private _ListOfInvNumCodes As New List(Of String)
    ''' <summary>
    ''' Sets the number of Store loop passes. The default 1 stores just this instance; 0 or less
    ''' skips every write, although the validation before the loop still runs.
    ''' </summary>
    Private _Quantity As Short = 1
    Private _BalSyntAccount As String = ""
    Private _DepSyntAccount As String = ""
    Private _ExpSyntAccount As String = ""
    Private _DeferredIncomeBalSyntAccount As String = ""
    Private _DeferredIncomeDepSyntAccount As String = ""
    Private _DeferredIncomeExpSyntAccount As String = ""
    ''' <summary>
    ''' A value of Nothing is written as DBNull. InnerLoad assigns this field only when fEXPDATE is
    ''' not NULL, so a NULL column leaves the current value in place.
    ''' </summary>
    Private _ExpDate As Date?
    Private _State As String = ""
    Private _FinUslLife As Short = 0
    Private _FinBalSum As Decimal = 0D
    Private _FinDepSum As Decimal = 0D
    Private _FinLiqSum As Decimal = 0D
    Private _FinIsDepreciate As Boolean = False
    Private _TaxUslLife As Short = 0
    Private _TaxBalSum As Decimal = 0D
    Private _TaxDepSum As Decimal = 0D
    Private _TaxLiqSum As Decimal = 0D
    Private _TaxIsDepreciate As Boolean = False
    Private _DefIncUslLife As Short = 0
    Private _DefIncBalSum As Decimal = 0D
    Private _DefIncDepSum As Decimal = 0D
    Private _DefIncIsDepreciate As Boolean = False

    ''' <summary>
    ''' Account values taken by InnerLoad from the first FAEngine move row.
    ''' CheckSyntheticAccountsEditability compares them, trimmed, with the current accounts to
    ''' decide whether movement and AMT rows have to be rewritten.
    ''' </summary>
    Private OldBalSyntAccount As String = ""
    Private OldDepSyntAccount As String = ""
    Private OldExpSyntAccount As String = ""
    Private OldDefIncBalSyntAccount As String = ""
    Private OldDefIncDepSyntAccount As String = ""
    Private OldDefIncExpSyntAccount As String = ""

    ''' <summary>
    ''' Working copies of the FAEngine lists. InnerLoad fills them from FAEngine, Store and
    ''' StoreToDraft replace or edit them, and the end of Store hands them back to FAEngine when
    ''' IsReloadFAEngineLists is set.
    ''' </summary>
    Private _FAOperList As List(Of FAEngine.FAOperationRow)
    Private _FAMoveList As List(Of FAMOV_Movement.FAMoveSpecificationRow)
    Private _FACalcList As List(Of FAEngine.FACalcRow)
    Private _FAAMTList As List(Of FAEngine.FAAMTRow)

    ''' <summary>
    ''' Set only after new rows have been added to FAEngine, either on Store's insert path or in
    ''' StoreToDraft. Only then does Store copy the four lists back into FAEngine.
    ''' </summary>
    Private IsReloadFAEngineLists As Boolean = False

#Region "Свойства"

    Public Property InvNumID() As Integer
        Get
            Return _InvNumID
        End Get
        Set(value As Integer)
            _InvNumID = value
        End Set
    End Property

    Public Property InvNumCode() As String
        Get
            Return _InvNumCode
        End Get
        Set(value As String)
            _InvNumCode = value
        End Set
    End Property

    Public Property Card() As String
        Get
            Return _Card
        End Get
        Set(value As String)
            _Card = value
        End Set
    End Property

    Public Property Caption() As String
        Get
            Return _Caption
        End Get
        Set(value As String)
            _Caption = value
        End Set
    End Property

    Public Property FullCaption() As String
        Get
            Return _FullCaption
        End Get
        Set(value As String)
            _FullCaption = value
        End Set
    End Property

    Public Property Type() As String
        Get
            Return _Type
        End Get
        Set(value As String)
            _Type = value
        End Set
    End Property

    Public Property Group() As String
        Get
            Return _Group
        End Get
        Set(value As String)
            _Group = value
        End Set
    End Property

    Public Property FAPurchaseMode() As String
        Get
            Return _FAPurchaseMode
        End Get
        Set(value As String)
            _FAPurchaseMode = value
        End Set
    End Property

    Public Property Department() As String
        Get
            Return _Department
        End Get
        Set(value As String)
            _Department = value
        End Set
    End Property

    Public Property ResponsePersonCode() As String
        Get
            Return _ResponsePersonCode
        End Get
        Set(value As String)
            _ResponsePersonCode = value
        End Set
    End Property

    Public Property PartnerCode() As String
        Get
            Return _PartnerCode
        End Get
        Set(value As String)
            _PartnerCode = value
        End Set
    End Property

    Public Property PartnerSyntAcc() As String
        Get
            Return _PartnerSyntAcc
        End Get
        Set(value As String)
            _PartnerSyntAcc = value
        End Set
    End Property

    Public Property DateIn() As Date
        Get
            Return _DateIn
        End Get
        Set(value As Date)
            _DateIn = value
        End Set
    End Property

    Public Property Maker() As String
        Get
            Return _Maker
        End Get
        Set(value As String)
            _Maker = value
        End Set
    End Property

    Public Property MakeYear() As Short
        Get
            Return _MakeYear
        End Get
        Set(value As Short)
            _MakeYear = value
        End Set
    End Property

    Public Property SerialNum() As String
        Get
            Return _SerialNum
        End Get
        Set(value As String)
            _SerialNum = value
        End Set
    End Property

    Public Property Passport() As String
        Get
            Return _Passport
        End Get
        Set(value As String)
            _Passport = value
        End Set
    End Property

    Public Property Brand() As String
        Get
            Return _Brand
        End Get
        Set(value As String)
            _Brand = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(value As String)
            _Description = value
        End Set
    End Property

    Public Property ListOfInvNumID() As List(Of Integer)
        Get
            Return _ListOfInvNumID
        End Get
        Set(value As List(Of Integer))
            _ListOfInvNumID = value
        End Set
    End Property

    Public Property ListOfInvNumCodes() As List(Of String)
        Get
            Return _ListOfInvNumCodes
        End Get
        Set(value As List(Of String))
            _ListOfInvNumCodes = value
        End Set
    End Property

    Public Property Quantity() As Short
        Get
            Return _Quantity
        End Get
        Set(value As Short)
            _Quantity = value
        End Set
    End Property

    Public Property BalSyntAccount() As String
        Get
            Return _BalSyntAccount
        End Get
        Set(value As String)
            _BalSyntAccount = value
        End Set
    End Property

    Public Property DepSyntAccount() As String
        Get
            Return _DepSyntAccount
        End Get
        Set(value As String)
            _DepSyntAccount = value
        End Set
    End Property

    Public Property ExpSyntAccount() As String
        Get
            Return _ExpSyntAccount
        End Get
        Set(value As String)
            _ExpSyntAccount = value
        End Set
    End Property

    Public Property DeferredIncomeBalSyntAccount() As String
        Get
            Return _DeferredIncomeBalSyntAccount
        End Get
        Set(value As String)
            _DeferredIncomeBalSyntAccount = value
        End Set
    End Property

    Public Property DeferredIncomeDepSyntAccount() As String
        Get
            Return _DeferredIncomeDepSyntAccount
        End Get
        Set(value As String)
            _DeferredIncomeDepSyntAccount = value
        End Set
    End Property

    Public Property DeferredIncomeExpSyntAccount() As String
        Get
            Return _DeferredIncomeExpSyntAccount
        End Get
        Set(value As String)
            _DeferredIncomeExpSyntAccount = value
        End Set
    End Property

    Public Property ExpDate() As Date?
        Get
            Return _ExpDate
        End Get
        Set(value As Date?)
            _ExpDate = value
        End Set
    End Property

    Public Property State() As String
        Get
            Return _State
        End Get
        Set(value As String)
            _State = value
        End Set
    End Property

    Public Property FinUslLife() As Short
        Get
            Return _FinUslLife
        End Get
        Set(value As Short)
            _FinUslLife = value
        End Set
    End Property

    Public Property FinBalSum() As Decimal
        Get
            Return _FinBalSum
        End Get
        Set(value As Decimal)
            _FinBalSum = value
        End Set
    End Property

    Public Property FinDepSum() As Decimal
        Get
            Return _FinDepSum
        End Get
        Set(value As Decimal)
            _FinDepSum = value
        End Set
    End Property

    Public Property FinLiqSum() As Decimal
        Get
            Return _FinLiqSum
        End Get
        Set(value As Decimal)
            _FinLiqSum = value
        End Set
    End Property

    Public Property FinIsDepreciate() As Boolean
        Get
            Return _FinIsDepreciate
        End Get
        Set(value As Boolean)
            _FinIsDepreciate = value
        End Set
    End Property

    Public Property TaxUslLife() As Short
        Get
            Return _TaxUslLife
        End Get
        Set(value As Short)
            _TaxUslLife = value
        End Set
    End Property

    Public Property TaxBalSum() As Decimal
        Get
            Return _TaxBalSum
        End Get
        Set(value As Decimal)
            _TaxBalSum = value
        End Set
    End Property

    Public Property TaxDepSum() As Decimal
        Get
            Return _TaxDepSum
        End Get
        Set(value As Decimal)
            _TaxDepSum = value
        End Set
    End Property

    Public Property TaxLiqSum() As Decimal
        Get
            Return _TaxLiqSum
        End Get
        Set(value As Decimal)
            _TaxLiqSum = value
        End Set
    End Property

    Public Property TaxIsDepreciate() As Boolean
        Get
            Return _TaxIsDepreciate
        End Get
        Set(value As Boolean)
            _TaxIsDepreciate = value
        End Set
    End Property

    Public Property DefIncUslLife() As Short
        Get
            Return _DefIncUslLife
        End Get
        Set(value As Short)
            _DefIncUslLife = value
        End Set
    End Property

    Public Property DefIncBalSum() As Decimal
        Get
            Return _DefIncBalSum
        End Get
        Set(value As Decimal)
            _DefIncBalSum = value
        End Set
    End Property

    Public Property DefIncDepSum() As Decimal
        Get
            Return _DefIncDepSum
        End Get
        Set(value As Decimal)
            _DefIncDepSum = value
        End Set
    End Property

    Public Property DefIncIsDepreciate() As Boolean
        Get
            Return _DefIncIsDepreciate
        End Get
        Set(value As Boolean)
            _DefIncIsDepreciate = value
        End Set
    End Property

    Protected Friend Property FAOperList As List(Of FAEngine.FAOperationRow)
        Get
            Return _FAOperList
        End Get
        Set(value As List(Of FAEngine.FAOperationRow))
            _FAOperList = value
        End Set
    End Property

    Protected Friend Property FAMoveList As List(Of FAMOV_Movement.FAMoveSpecificationRow)
        Get
            Return _FAMoveList
        End Get
        Set(value As List(Of FAMOV_Movement.FAMoveSpecificationRow))
            _FAMoveList = value
        End Set
    End Property

    Protected Friend Property FACalcList As List(Of FAEngine.FACalcRow)
        Get
            Return _FACalcList
        End Get
        Set(value As List(Of FAEngine.FACalcRow))
            _FACalcList = value
        End Set
    End Property

    Protected Friend Property FAAMTList As List(Of FAEngine.FAAMTRow)
        Get
            Return _FAAMTList
        End Get
        Set(value As List(Of FAEngine.FAAMTRow))
            _FAAMTList = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Creates an unsaved instance. InnerInitialize gives empty row lists, FinIsDepreciate starts
    ''' True, and outside convert mode the partner account defaults to BOS.Params.FAPartnerAccPur.
    ''' </summary>
    Public Sub New(ByVal BOS As BusinessObjectsServer)
        MyBase.New(BOS, True, "")
        InnerInitialize()
        Me.FinIsDepreciate = True
        If Not BOS.ConvertMode Then
            Me.PartnerSyntAcc = BOS.Params.FAPartnerAccPur
        End If
    End Sub

    ''' <summary>
    ''' Guid.Empty yields an empty, unsaved instance without touching the database. Any other GUID
    ''' goes through Load, which loads the base document before reading FAINVNUM by fBASE.
    ''' </summary>
    Public Sub New(ByVal BOS As BusinessObjectsServer, ByVal mISN As Guid)
        MyBase.New(BOS, True, "")
        InnerInitialize()
        If mISN <> Guid.Empty Then
            Load(mISN)
        End If
    End Sub

    ''' <summary>
    ''' The FAINVNUM row is read first because it carries fBASE, which InnerLoad passes to
    ''' OverWriteISN_OnlyForConvert. The base document is then loaded by ISN, except in convert
    ''' mode. A missing ID throws FAInvNumIDNotExist.
    ''' </summary>
    Public Sub New(BOS As BusinessObjectsServer, intInvNumID As Integer)
        MyBase.New(BOS, True, "")
        InnerInitialize()
        InnerLoad(LoadMode.LoadByID, "", intInvNumID, Guid.Empty)
        If Not BOS.ConvertMode Then
            MyBase.Load(ISN)
        End If
    End Sub

    ''' <summary>
    ''' Follows the same order as the ID constructor, keyed on the code. An unknown code throws
    ''' FAInvNumNotExist with the code in the message.
    ''' </summary>
    Public Sub New(ByVal BOS As BusinessObjectsServer, InventoryNumberCode As String)
        MyBase.New(BOS, True, "")
        InnerInitialize()
        InnerLoad(LoadMode.LoadByCode, InventoryNumberCode, -1, Guid.Empty)
        If Not BOS.ConvertMode Then
            MyBase.Load(ISN)
        End If
    End Sub

    ''' <summary>
    ''' Loads the base document first, then the FAINVNUM row whose fBASE equals the GUID. In this
    ''' mode InnerLoad does not write fBASE back, since the GUID is already the document's own.
    ''' </summary>
    Public Overrides Sub Load(ByVal mISN As Guid)
        MyBase.Load(mISN)
        InnerLoad(LoadMode.LoadByBase, "", -1, mISN)
    End Sub

    ''' <summary>
    ''' Reads only the FAINVNUM columns, because LoadOnlyFromFAINVNUM is True. Department, accounts,
    ''' sums and the Old* values are therefore not refreshed from FAEngine here. The base document
    ''' is then loaded by ISN outside convert mode.
    ''' </summary>
    Public Overloads Sub Load(InventoryNumberCode As String)
        InnerLoad(LoadMode.LoadByCode, InventoryNumberCode, -1, Guid.Empty, True)
        If Not BOS.ConvertMode Then
            MyBase.Load(ISN)
        End If
    End Sub

    ''' <summary>
    ''' Same as the code overload, keyed on the numeric ID.
    ''' </summary>
    Public Overloads Sub Load(ByVal intInvNumID As Integer)
        InnerLoad(LoadMode.LoadByID, "", intInvNumID, Guid.Empty, True)
        If Not BOS.ConvertMode Then
            MyBase.Load(ISN)
        End If
    End Sub

    ''' <summary>
    ''' Gives the four row lists empty, non-Nothing values so that Store can call Clear, Add and
    ''' Count on them before any load.
    ''' </summary>
    Private Sub InnerInitialize()
        _FAOperList = New List(Of FAEngine.FAOperationRow)
        _FAMoveList = New List(Of FAMOV_Movement.FAMoveSpecificationRow)
        _FACalcList = New List(Of FAEngine.FACalcRow)
        _FAAMTList = New List(Of FAEngine.FAAMTRow)
    End Sub

    ''' <summary>
    ''' Body writing is delegated to CommonFillBody; ParseBody below uses the matching
    ''' CommonParseBody.
    ''' </summary>
    Protected Overrides Sub FillBody(ByVal bodyWriter As DocumentBodyWriter)
        CommonFillBody(bodyWriter)
    End Sub

    Protected Overrides Sub ParseBody(ByVal bodyReader As DocumentBodyReader)
        CommonParseBody(bodyReader)
    End Sub

    ''' <summary>
    ''' Selects the column InnerLoad filters on (fINVNUMCODE, fINVNUMID or fBASE). It also picks
    ''' which error is thrown when no row matches.
    ''' </summary>
    Private Enum LoadMode As Short
        LoadByCode = 0
        LoadByID = 1
        LoadByBase = 2
    End Enum

    ''' <summary>
    ''' Reads the FAINVNUM row chosen by Mode_Load into the fields; only the first row returned is
    ''' read. Outside convert mode, and unless LoadOnlyFromFAINVNUM is True, it then derives
    ''' department, accounts and sums from the FAEngine lists. When no row matches, an ASException
    ''' is thrown whose text depends on the mode.
    ''' </summary>
    Private Sub InnerLoad(Mode_Load As LoadMode, InventoryNumberCode As String, intInvNumID As Integer, mBaseISN As Guid, Optional LoadOnlyFromFAINVNUM As Boolean = False)

        Using CommandGetFAInvNum As New SqlCommand()
            With CommandGetFAInvNum
                .Connection = BOS.Connection
                .CommandText = " SELECT * FROM FAINVNUM WHERE "

                If Mode_Load = LoadMode.LoadByCode Then
                    .CommandText &= " fINVNUMCODE = @InvNumCode "
                    ' The code parameter is sized 12, the same as @InvNumCode and @NewInvNumCode
                    ' in the stored procedure calls further down.
                    CommandGetFAInvNum.Parameters.Add("@InvNumCode", SqlDbType.NVarChar, 12).Value = InventoryNumberCode
                ElseIf Mode_Load = LoadMode.LoadByID Then
                    .CommandText &= " fINVNUMID = @InvNumID "
                    CommandGetFAInvNum.Parameters.Add("@InvNumID", SqlDbType.Int).Value = intInvNumID
                ElseIf Mode_Load = LoadMode.LoadByBase Then
                    .CommandText &= " fBASE = @BaseISN "
                    CommandGetFAInvNum.Parameters.Add("@BaseISN", SqlDbType.UniqueIdentifier).Value = mBaseISN
                End If

                Using SqlReader = CommandGetFAInvNum.ExecuteReader()
                    If SqlReader.Read() Then
                        _InvNumID = SqlReader.GetInt32(SqlReader.GetOrdinal("fINVNUMID"))
                        _InvNumCode = SqlReader.GetString(SqlReader.GetOrdinal("fINVNUMCODE"))
                        _Card = SqlReader.GetString(SqlReader.GetOrdinal("fCARD"))
                        _Caption = SqlReader.GetString(SqlReader.GetOrdinal("fCAPTION"))
                        _FullCaption = SqlReader.GetString(SqlReader.GetOrdinal("fFULLCAPTION"))
                        _Type = SqlReader.GetString(SqlReader.GetOrdinal("fTYPE"))
                        _Group = SqlReader.GetString(SqlReader.GetOrdinal("fGROUP"))
                        _FAPurchaseMode = SqlReader.GetString(SqlReader.GetOrdinal("fPURCHASEMODE"))
                        _DateIn = SqlReader.GetDateTime(SqlReader.GetOrdinal("fDATEIN"))
                        _Maker = SqlReader.GetString(SqlReader.GetOrdinal("fMAKER"))
                        ' VATType is not declared in this class. It is filled here from fVATTYPE
                        ' and checked later in Store against the VAT short-type list.
                        VATType = SqlReader.GetString(SqlReader.GetOrdinal("fVATTYPE"))
                        _MakeYear = SqlReader.GetInt16(SqlReader.GetOrdinal("fMAKEYEAR"))
                        _SerialNum = SqlReader.GetString(SqlReader.GetOrdinal("fSERIALNUM"))
                        _Passport = SqlReader.GetString(SqlReader.GetOrdinal("fPASSPORT"))
                        _Brand = SqlReader.GetString(SqlReader.GetOrdinal("fBRAND"))
                        ' fEXPDATE may be NULL; then _ExpDate keeps its current value, which is
                        ' Nothing on a fresh instance.
                        If Not SqlReader.IsDBNull(SqlReader.GetOrdinal("fEXPDATE")) Then
                            _ExpDate = SqlReader.GetDateTime(SqlReader.GetOrdinal("fEXPDATE"))
                        End If
                        _PartnerSyntAcc = SqlReader.GetString(SqlReader.GetOrdinal("fPARTACC"))
                        ' For code and ID loads the document GUID is not known yet, so it is taken
                        ' from fBASE. A base load already has it.
                        If Mode_Load <> LoadMode.LoadByBase Then
                            OverWriteISN_OnlyForConvert = SqlReader.GetGuid(SqlReader.GetOrdinal("fBASE"))
                        End If
                    Else
                        If Mode_Load = LoadMode.LoadByCode Then
                            Throw New ASException(String.Format(Resources.Resources.FAInvNumNotExist, InventoryNumberCode))
                        ElseIf Mode_Load = LoadMode.LoadByID Then
                            Throw New ASException(String.Format(Resources.Resources.FAInvNumIDNotExist, CStr(intInvNumID)))
                        ElseIf Mode_Load = LoadMode.LoadByBase Then
                            Throw New ASException(Core.Resources.InvalidDocISN)
                        End If
                    End If

                End Using
            End With
        End Using
        ' Reached only when a row was read, because the no-row branch of each of the three modes
        ' throws.
        MyBase.StoredInDb = True

        ' Convert mode and the FAINVNUM-only overloads stop here and leave the list-derived fields
        ' at their previous values.
        If Not BOS.ConvertMode AndAlso Not LoadOnlyFromFAINVNUM Then

            _FAOperList = FAEngine.FAOperList
            ' Count is used as a Boolean, so any non-zero count reads the first operation's
            ' DepartmentIn.
            If _FAOperList.Count Then
                _Department = _FAOperList(0).DepartmentIn
            End If

            _FAMoveList = FAEngine.FAMoveList
            ' The first move row supplies the three accounts. The same values are copied into the
            ' Old* fields, which Store later uses to detect account edits.
            If _FAMoveList.Count Then
                _BalSyntAccount = _FAMoveList(0).BalSyntAccount
                _DepSyntAccount = _FAMoveList(0).DepSyntAccount
                _ExpSyntAccount = _FAMoveList(0).ExpSyntAccount

                OldBalSyntAccount = _BalSyntAccount
                OldDepSyntAccount = _DepSyntAccount
                OldExpSyntAccount = _ExpSyntAccount
            End If

            _FACalcList = FAEngine.FACalcList
            If _FACalcList.Count Then
                _FinBalSum = _FACalcList(0).FinBalSum
                _FinLiqSum = _FACalcList(0).FinLiqSum
                _FinUslLife = _FACalcList(0).FinUslLife
                ' With more than one calc row, both IsDepreciate flags come from the second row;
                ' with one row they come from the first. The Bal, Liq and UslLife values always
                ' come from row 0.
                _FinIsDepreciate = _FACalcList(If(_FACalcList.Count > 1, 1, 0)).FinIsDepreciate
                _TaxBalSum = _FACalcList(0).TaxBalSum
                _TaxLiqSum = _FACalcList(0).TaxLiqSum
                _TaxUslLife = _FACalcList(0).TaxUslLife
                _TaxIsDepreciate = _FACalcList(If(_FACalcList.Count > 1, 1, 0)).TaxIsDepreciate
                ' For draft or deleted documents, the Dep sums come from the first calc row's
                ' FinNewDepSum and TaxNewDepSum, which StoreToDraft fills. Stored documents get
                ' them from the AMT rows below.
                If IsDraftOrDeleted Then
                    _FinDepSum = _FACalcList(0).FinNewDepSum
                    _TaxDepSum = _FACalcList(0).TaxNewDepSum
                End If
            End If

            _FAAMTList = FAEngine.FAAMTList
            ' Each AMT row not flagged IsOpAMT overwrites the Dep sums, so the last such row wins.
            ' The non-PUR AMT rows that Store builds carry IsOpAMT and are skipped.
            For Each AMT As FAEngine.FAAMTRow In _FAAMTList
                If Not AMT.IsOpAMT Then
                    _FinDepSum = AMT.FinDepSum
                    _TaxDepSum = AMT.TaxDepSum
                End If
            Next

        End If
    End Sub

    ''' <summary>
    ''' Copies Comment into Description and turns the responsible-employee and partner IDs into
    ''' codes.
    ''' </summary>
    Protected Overrides Sub GettingCodesFromIdentifiers()
        _Description = Comment
        _ResponsePersonCode = GetEmployeeCodeFromEmployeeID(BOS, EmplIDRespIn, Nothing)
        _PartnerCode = GetPartnerCodeFromPartnerID(BOS, PartnerID, Nothing)
    End Sub

    ''' <summary>
    ''' Works in the reverse direction of GettingCodesFromIdentifiers. Store runs it before the
    ''' loop, so the operation and AMT rows copy a current EmplIDRespIn. PartnerName is cleared
    ''' first and filled only when the partner lookup returns a Partner object.
    ''' </summary>
    Protected Overrides Sub GettingIdentifiersFromCodes()
        Comment = _Description
        EmplIDRespIn = GetEmployeeIDFromEmployeeCode(BOS, _ResponsePersonCode, Nothing)
        Dim Ptnr As Partner = Nothing
        PartnerID = GetPartnerIDFromPartnerCode(BOS, PartnerCode, Ptnr)
        PartnerName = ""
        If Ptnr IsNot Nothing Then
            PartnerName = Ptnr.Caption
        End If
    End Sub

    ''' <summary>
    ''' Checks the Fin figures in a fixed order, and each failure names the field to highlight.
    ''' FinUslLife may be 0 only when the type's cache row is missing or has UseLife off, and
    ''' FinBalSum must be above 0. FinDepSum and FinLiqSum must each lie between 0 and FinBalSum and
    ''' together not exceed it. Example: FinBalSum 1000, FinDepSum 600 and FinLiqSum 500 pass both
    ''' single checks, but 1100 &gt; 1000 throws, tagged "FinBalSum".
    ''' </summary>
    Private Sub CheckFinancialInfo()

        If _FinUslLife < 0 Then
            Throw New ASException(String.Format(Resources.Resources.FAFieldCantBeNegative, Resources.Resources.FADeadline), "FinUslLife")
        End If

        If _FinUslLife = 0 Then
            Dim FinTypeRow = BOS.Cache.FATypes().GetFATypeByCode(_Type, True)
            If FinTypeRow IsNot Nothing AndAlso FinTypeRow.UseLife Then
                Throw New ASException(Resources.Resources.FAFinUsLifeIsEmpty, "FinUslLife")
            End If
        End If

        If _FinBalSum < 0 Then
            Throw New ASException(String.Format(Resources.Resources.FAFieldCantBeNegative, Resources.Resources.FAInitialValue), "FinBalSum")
        End If

        If _FinBalSum = 0 Then
            Throw New ASException(Resources.Resources.FAFinInitValIsEmpty, "FinBalSum")
        End If

        If _FinDepSum < 0 Then
            Throw New ASException(Resources.Resources.FACalcDeprCantBeNegative, "FinDepSum")
        End If

        If _FinLiqSum < 0 Then
            Throw New ASException(Resources.Resources.FALiqSumCantBeNegative, "FinLiqSum")
        End If

        If _FinDepSum > _FinBalSum Then
            Throw New ASException(Resources.Resources.FACalcDeprValNotGrInitVal, "FinDepSum")
        End If

        If _FinLiqSum > _FinBalSum Then
            Throw New ASException(Resources.Resources.FALiqSumValNotGrInitVal, "FinLiqSum")
        End If

        If _FinDepSum + _FinLiqSum > _FinBalSum Then
            Throw New ASException(Resources.Resources.FACalcDeprAndLiqSumTotalNotGrInitVal, "FinBalSum")
        End If

    End Sub

    ''' <summary>
    ''' Applies the same rules as CheckFinancialInfo to the Tax figures, except that TaxUslLife and
    ''' TaxBalSum may be 0 and no type lookup is made. All four Tax values at 0 therefore pass.
    ''' </summary>
    Private Sub CheckTaxInfo()

        If _TaxUslLife < 0 Then
            Throw New ASException(String.Format(Resources.Resources.FAFieldCantBeNegative, Resources.Resources.FADeadline), "TaxUslLife")
        End If

        If _TaxBalSum < 0 Then
            Throw New ASException(String.Format(Resources.Resources.FAFieldCantBeNegative, Resources.Resources.FAInitialValue), "TaxBalSum")
        End If

        If _TaxDepSum < 0 Then
            Throw New ASException(Resources.Resources.FACalcDeprCantBeNegative, "TaxDepSum")
        End If

        If _TaxLiqSum < 0 Then
            Throw New ASException(Resources.Resources.FALiqSumCantBeNegative, "TaxLiqSum")
        End If

        If _TaxDepSum > _TaxBalSum Then
            Throw New ASException(Resources.Resources.FACalcDeprValNotGrInitVal, "TaxDepSum")
        End If

        If _TaxLiqSum > _TaxBalSum Then
            Throw New ASException(Resources.Resources.FALiqSumValNotGrInitVal, "TaxLiqSum")
        End If

        If _TaxDepSum + _TaxLiqSum > _TaxBalSum Then
            Throw New ASException(Resources.Resources.FACalcDeprAndLiqSumTotalNotGrInitVal, "TaxBalSum")
        End If

    End Sub

    ''' <summary>
    ''' Each non-blank account (partner, Bal, Dep, Exp) must exist in the accounts cache and be a
    ''' Leaf; blank accounts raise nothing. The message names the inventory code, the account's role
    ''' and its code, and the second argument names the field to highlight.
    ''' </summary>
    Private Sub CheckSyntheticAccountsValidity()
        Dim dbAccRow As Directories.AccountsCacheRow

        If Not String.IsNullOrWhiteSpace(PartnerSyntAcc) Then
            dbAccRow = BOS.Cache.Accounts().GetAccountByCode(_PartnerSyntAcc, True)
            If dbAccRow Is Nothing Then
                Throw New ASException(
                                    String.Format(Resources.Resources.FAAccNotExist,
                                                _InvNumCode.Trim,
                                                Resources.Resources.MatakararAccount,
                                                _PartnerSyntAcc.Trim),
                                    "PartnerSyntAcc")
            End If
            ' Reached only when dbAccRow was found, since the Nothing case throws just above.
            If Not dbAccRow.Leaf Then
                Throw New ASException(
                                    String.Format(Resources.Resources.IncorrectAccInFA,
                                                _InvNumCode.Trim,
                                                Resources.Resources.MatakararAccount,
                                                _PartnerSyntAcc.Trim),
                                    "PartnerSyntAcc")
            End If
        End If

        If Not String.IsNullOrWhiteSpace(_BalSyntAccount) Then
            dbAccRow = BOS.Cache.Accounts().GetAccountByCode(_BalSyntAccount, True)
            If dbAccRow Is Nothing Then
                Throw New ASException(
                                    String.Format(Resources.Resources.FAAccNotExist,
                                                _InvNumCode.Trim,
                                                Resources.Resources.FAFirstCostAcc,
                                                _BalSyntAccount.Trim),
                                    "BalSyntAccount")
            End If
            If Not dbAccRow.Leaf Then
                Throw New ASException(
                                    String.Format(Resources.Resources.IncorrectAccInFA,
                                                _InvNumCode.Trim,
                                                Resources.Resources.FAFirstCostAcc,
                                                _BalSyntAccount.Trim),
                                    "BalSyntAccount")
            End If
        End If

        If Not String.IsNullOrWhiteSpace(_DepSyntAccount) Then
            dbAccRow = BOS.Cache.Accounts().GetAccountByCode(_DepSyntAccount, True)
            If dbAccRow Is Nothing Then
                Throw New ASException(
                                    String.Format(Resources.Resources.FAAccNotExist, _InvNumCode.Trim, Resources.Resources.FAAmortAcc, _DepSyntAccount.Trim),
                                    "DepSyntAccount")
            End If
            If Not dbAccRow.Leaf Then
                Throw New ASException(
                                    String.Format(Resources.Resources.IncorrectAccInFA,
                                                _InvNumCode.Trim,
                                                Resources.Resources.FAAmortAcc,
                                                _DepSyntAccount.Trim),
                                    "DepSyntAccount")
            End If
        End If

        If Not String.IsNullOrWhiteSpace(_ExpSyntAccount) Then
            dbAccRow = BOS.Cache.Accounts().GetAccountByCode(_ExpSyntAccount, True)
            If dbAccRow Is Nothing Then
                Throw New ASException(
                                    String.Format(Resources.Resources.FAAccNotExist,
                                                _InvNumCode.Trim,
                                                Resources.Resources.ExpAcc,
                                                _ExpSyntAccount.Trim),
                                    "ExpSyntAccount")
            End If
            If Not dbAccRow.Leaf Then
                Throw New ASException(
                                    String.Format(Resources.Resources.IncorrectAccInFA,
                                                _InvNumCode.Trim,
                                                Resources.Resources.ExpAcc,
                                                _ExpSyntAccount.Trim),
                                    "ExpSyntAccount")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies only to a stored, non-draft document whose trimmed Bal, Dep or Exp account differs
    ''' from the Old* value. It then sets the ByRef flag and asks GetFALastAMTDocument for a
    ''' document ISN. An empty result throws FAInvNumNotExist, and an ISN other than this document's
    ''' throws FAInvNumHasOperationsAccNotEditable; only a match lets the change through. "2110 "
    ''' and "2110" compare equal.
    ''' </summary>
    Private Sub CheckSyntheticAccountsEditability(ByRef isChangeAnyOfSyntAccounts As Boolean)
        Dim NotEditableDocISN As Guid

        If Not IsDraftOrDeleted AndAlso StoredInDb Then
            If OldBalSyntAccount.Trim() <> _BalSyntAccount.Trim() OrElse
                OldDepSyntAccount.Trim() <> _DepSyntAccount.Trim() OrElse
                OldExpSyntAccount.Trim() <> _ExpSyntAccount.Trim() Then
                ' Set before the lookup, so that when the lookup passes, Store rewrites the move
                ' and AMT rows and runs UpdateFARestNew.
                isChangeAnyOfSyntAccounts = True

                BOS.CS().GetFALastAMTDocument(_InvNumID, _InvNumCode, NotEditableDocISN, Date.MinValue, 0)
                If NotEditableDocISN = Guid.Empty Then
                    Throw New ASException(
                        String.Format(Resources.Resources.FAInvNumNotExist,
                                    _InvNumCode.Trim))
                ElseIf NotEditableDocISN <> ISN Then
                    Throw New ASException(
                        String.Format(Resources.Resources.FAInvNumHasOperationsAccNotEditable,
                                    _InvNumCode.Trim),
                        "BalSyntAccount")
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Validation runs once before the loop; convert mode skips most of it, and drafts skip the
    ''' completeness and sum checks. Each pass then prepares rows, regenerates entries if asked,
    ''' writes FAINVNUM (by edit, convert update or insert), pushes rows to FAEngine or the draft
    ''' tables, and calls the base Store.
    ''' </summary>
    Public Overrides Sub Store(sr As StoreRequest)
        ' Only the FAPPP_PurchasePuttingDoc type uses ExpDate: it adds a PIO operation, needs
        ' ExpDate for non-draft saves, and dates the document. For that type with ExpDate set,
        ' DocDate takes ExpDate; for any other type, or with ExpDate empty, DocDate takes DateIn.
        Dim isChangePartnerAcc As Boolean = (DocType = DocumentType.FAPPP_PurchasePuttingDoc)
        DocDate = If(isChangePartnerAcc AndAlso ExpDate.HasValue, ExpDate.Value, DateIn)
        Dim isChangeAnyOfSyntAccounts As Boolean = False

        RemoveIllegalChars()

        ' Convert mode skips every check in this block, including the working period, code, type
        ' and account checks.
        If Not BOS.ConvertMode Then

            ' DateIn must fall in a working period, and so must ExpDate when it dates the
            ' document. The third argument names the field for the error.
            BOS.CS().CheckWorkingPeriod(DateIn, True, "IncomeDate")
            If isChangePartnerAcc AndAlso ExpDate.HasValue Then
                BOS.CS().CheckWorkingPeriod(ExpDate.Value, True, "ExpDate")
            End If

            If String.IsNullOrWhiteSpace(InvNumCode) Then
                Throw New ASException(Resources.Resources.ValidateEmptyNumber, "FAInvNum")
            End If

            If String.IsNullOrWhiteSpace(Type) Then
                Throw New ASException(
                        String.Format(Core.Resources.FieldIsEmpty,
                                    Resources.Resources.FAType),
                        "FAType")
            End If

            ' Type must exist in the type cache, even for drafts.
            If BOS.Cache.FATypes().GetFATypeByCode(Type, True) Is Nothing Then
                Throw New ASException(
                        String.Format(Resources.Resources.ValueDoesNotExistInTheListWithName,
                                    Resources.Resources.FAType, Type, Resources.Resources.FATypes),
                        "FAType")
            End If

            If MakeYear < 0 Then
                Throw New ASException(
                    String.Format(Resources.Resources.FAFieldCantBeNegative,
                                Resources.Resources.FAMakeYear),
                    "MakeYear")
            End If

            ' Department and Group are optional here, but when given they must exist. Department
            ' becomes mandatory below for non-draft saves.
            If Not String.IsNullOrWhiteSpace(Department) AndAlso BOS.Cache.FADepartments().GetFADepartmentByCode(Department, False, True) Is Nothing Then
                Throw New ASException(
                        String.Format(Resources.Resources.ValueDoesNotExistInTheListWithName,
                                    Resources.Resources.FAWhereabouts, Department, Resources.Resources.FAStructDepartments),
                        "FADepartment")
            End If

            If Not String.IsNullOrWhiteSpace(Group) AndAlso BOS.Cache.FAGroups().GetFAGroupByCode(Group, True) Is Nothing Then
                Throw New ASException(
                        String.Format(Resources.Resources.ValueDoesNotExistInTheListWithName,
                                    Resources.Resources.FAGroupShort, Group, Resources.Resources.FAGroups),
                        "FAGroup")
            End If

            ' Account existence is checked for drafts too; whether accounts may be changed is
            ' checked only for non-drafts, further down.
            CheckSyntheticAccountsValidity()

            ' Non-draft saves also require a caption, a department, a responsible person, a valid
            ' ExpDate for the purchase-putting type, consistent Fin/Tax figures, and permission to
            ' change accounts.
            If Not sr.MakeDraft Then

                If String.IsNullOrWhiteSpace(Caption) Then
                    Throw New ASException(Resources.Resources.ValidateEmptyName, "Caption")
                End If

                If String.IsNullOrWhiteSpace(Department) Then
                    Throw New ASException(
                        String.Format(Core.Resources.FieldIsEmpty,
                                    Resources.Resources.FAWhereabouts),
                        "FADepartment")
                End If

                If String.IsNullOrWhiteSpace(ResponsePersonCode) Then
                    Throw New ASException(
                        String.Format(Core.Resources.FieldIsEmpty,
                                    Resources.Resources.FAPersonInCharge),
                        "ResponsePerson")
                End If

                If isChangePartnerAcc Then
                    If Not ExpDate.HasValue Then
                        Throw New ASException(Resources.Resources.FAExpDateIsEmpty, "ExpDate")
                    End If

                    ' ExpDate equal to DateIn is accepted; only an earlier ExpDate throws.
                    If ExpDate.Value < DateIn Then
                        Throw New ASException(Resources.Resources.FAExpDateNotLessInpDate, "ExpDate")
                    End If
                End If

                CheckFinancialInfo()
                CheckTaxInfo()
                ' Fills isChangeAnyOfSyntAccounts, which decides, for an edited document, whether
                ' the move and AMT rows are rewritten and UpdateFARestNew runs.
                CheckSyntheticAccountsEditability(isChangeAnyOfSyntAccounts)
            End If

        End If

        If Not BOS.ConvertMode Then
            ' Turns codes into IDs before the loop, since the operation and AMT rows copy
            ' EmplIDRespIn.
            GettingIdentifiersFromCodes()
        End If

        ' VATType, when set, must match a Code in the VAT short-type list. This check runs in
        ' convert mode too.
        If Not String.IsNullOrWhiteSpace(VATType) AndAlso
            (From row In BOS.Data().GetVATShortTypesDataProviderInnerDir(False).Execute(Nothing)
             Where row.Code = VATType
             Select row.Caption).Count = 0 Then

            Dim ValueDoesNotExistMessage = String.Format(Resources.Resources.ValueDoesNotExistInTheListWithName,
                                                         Core.Resources.VATTypes, VATType, Core.Resources.AAH)

            ' In convert mode an unknown VATType is added to DocLogComment together with the
            ' inventory code and then cleared, so the row is still stored. Otherwise it aborts the
            ' save.
            If Not BOS.ConvertMode Then
                Throw New ASException(ValueDoesNotExistMessage, "VATType")
            Else
                sr.DocLogComment &= " " & ValueDoesNotExistMessage & " - " & InvNumCode
                VATType = ""
            End If
        End If

        ' A non-empty code list means a multi-unit purchase, and every code in it is checked
        ' against FAINVNUM before anything is written.
        If ListOfInvNumCodes.Count > 0 Then
            FAGroupPurchaseValidate()
        End If

        ' Example: Quantity 1 gives one pass (i = 0) with the loaded or entered code. Quantity 3
        ' gives passes 0 to 2, and passes 1 and 2 switch to ListOfInvNumCodes(1) and (2).
        For i As Integer = 0 To Quantity - 1

            ' Local list that hides the FAOperList property inside the loop; it is the list handed
            ' to FAEngine after the FAINVNUM write.
            Dim FAOperList As New List(Of FAEngine.FAOperationRow)
            If Not sr.MakeDraft Then

                ' Edit of a stored, non-draft document: the loaded operation and move rows are
                ' updated in place, and the local list is the same object as _FAOperList.
                If StoredInDb AndAlso Not IsDraftOrDeleted Then

                    FAOperList = _FAOperList
                    For Each FAOper In FAOperList
                        ' PUR takes DateIn and the incoming department and employee. PIO takes
                        ' ExpDate and puts the same department and employee on both sides.
                        If FAOper.Op = "PUR" Then
                            FAOper.Date = DateIn
                            FAOper.DepartmentIn = Department
                            FAOper.EmplIDRespIn = EmplIDRespIn
                        ElseIf FAOper.Op = "PIO" Then
                            FAOper.Date = ExpDate.Value
                            FAOper.DepartmentOut = Department
                            FAOper.DepartmentIn = Department
                            FAOper.EmplIDRespOut = EmplIDRespIn
                            FAOper.EmplIDRespIn = EmplIDRespIn
                        End If
                    Next

                    For Each MoveSpecificationRow In _FAMoveList
                        MoveSpecificationRow.BalSyntAccount = BalSyntAccount
                        MoveSpecificationRow.DepSyntAccount = DepSyntAccount
                        MoveSpecificationRow.ExpSyntAccount = ExpSyntAccount
                    Next

                Else
                    ' New or draft document: always a PUR row, plus a PIO row for the
                    ' purchase-putting type, followed by a single move row carrying the three
                    ' accounts.
                    Dim FAOperRow As New FAEngine.FAOperationRow
                    FAOperRow.Date = DateIn
                    FAOperRow.Op = "PUR"
                    FAOperRow.DepartmentIn = Department
                    FAOperRow.EmplIDRespIn = EmplIDRespIn
                    FAOperList.Add(FAOperRow)
                    If isChangePartnerAcc Then
                        FAOperRow = New FAEngine.FAOperationRow()
                        With FAOperRow
                            .Date = ExpDate.Value
                            .Op = "PIO"
                            .DepartmentOut = Department
                            .DepartmentIn = Department
                            .EmplIDRespOut = EmplIDRespIn
                            .EmplIDRespIn = EmplIDRespIn
                        End With
                        FAOperList.Add(FAOperRow)
                    End If

                    ' FAMoveList here is the property, so the single new move row replaces
                    ' whatever _FAMoveList held.
                    FAMoveList.Clear()
                    Dim MoveSpecificationRow As New FAMOV_Movement.FAMoveSpecificationRow(Me)
                    MoveSpecificationRow.InvNumID = InvNumID
                    MoveSpecificationRow.BalSyntAccount = BalSyntAccount
                    MoveSpecificationRow.DepSyntAccount = DepSyntAccount
                    MoveSpecificationRow.ExpSyntAccount = ExpSyntAccount
                    FAMoveList.Add(MoveSpecificationRow)

                End If

                ' Builds one calc row per operation, in list order. OpID 1 and 2 are placeholders
                ' for PUR and the other operation. The PUR row carries the UslLife, Bal and Liq
                ' values. For the purchase-putting type both IsDepreciate flags are False on PUR
                ' and take the card's values only on the second row.
                Dim FACalcList As New List(Of FAEngine.FACalcRow)

                For Each FAOper As FAEngine.FAOperationRow In FAOperList
                    Dim FACalcRow As New FAEngine.FACalcRow
                    With FACalcRow
                        .InvNumID = InvNumID
                        If FAOper.Op = "PUR" Then
                            .FinUslLife = FinUslLife
                            .FinBalSum = FinBalSum
                            .FinLiqSum = FinLiqSum
                            .TaxUslLife = TaxUslLife
                            .TaxBalSum = TaxBalSum
                            .TaxLiqSum = TaxLiqSum
                            .FinIsDepreciate = If(isChangePartnerAcc, False, FinIsDepreciate)
                            .TaxIsDepreciate = If(isChangePartnerAcc, False, TaxIsDepreciate)
                            .OpID = 1
                        Else
                            .FinIsDepreciate = FinIsDepreciate
                            .TaxIsDepreciate = TaxIsDepreciate
                            .OpID = 2
                        End If
                    End With
                    FACalcList.Add(FACalcRow)
                Next

                ' Builds one AMT row per operation with the same placeholder OpIDs. The Dep sums
                ' sit on the PUR row; the other row is flagged IsOpAMT, which InnerLoad skips when
                ' it reads Dep sums back.
                Dim FAAMTList As New List(Of FAEngine.FAAMTRow)

                For Each FAOper As FAEngine.FAOperationRow In FAOperList
                    Dim FAAMTRow As New FAEngine.FAAMTRow
                    With FAAMTRow
                        .InvNumID = InvNumID
                        .Department = Department
                        .EmplIDResp = EmplIDRespIn
                        .ExpSyntAccount = ExpSyntAccount
                        If FAOper.Op = "PUR" Then
                            .FinDepSum = FinDepSum
                            .TaxDepSum = TaxDepSum
                            .OpID = 1
                        Else
                            .IsOpAMT = True
                            .OpID = 2
                        End If
                    End With
                    FAAMTList.Add(FAAMTRow)
                Next

                ' Replaces the working lists. On the edit path the calc list is not sent to
                ' FAEngine below; only the AMT list is, and only when an account changed.
                _FACalcList = FACalcList
                _FAAMTList = FAAMTList

            End If

            ' The new entries are generated before SetNewEntryList is called, and then added one
            ' by one. This happens only when the request asks for it and
            ' ValidateOnRegenerateSystemEntries agrees.
            If sr.RegenerateEntries AndAlso ValidateOnRegenerateSystemEntries(sr) Then
                Dim newEntriesList = GenerateSystemEntries()
                SetNewEntryList()
                For Each Entry In newEntriesList
                    AddNewEntry(Entry)
                Next

            End If

            ' When ProcessStoreMode returns True, the whole Store ends here, before any FAINVNUM
            ' write and for all remaining passes.
            If ProcessStoreMode(sr) Then
                Exit Sub
            End If

            ' A new order number is taken for an unsaved document, or when DocDate differs from
            ' OldDocDate, for instance after DateIn or ExpDate changed.
            If Not StoredInDb OrElse DocDate <> OldDocDate Then
                DocOrderNum = GetDocOrderNum()
            End If

            ' Summ mirrors FinBalSum. For passes after the first, a new GUID, the next listed code
            ' and StoredInDb = False turn the same instance into a fresh document, so one of the
            ' unsaved branches below handles it.
            Summ = _FinBalSum
            If i > 0 Then
                OverWriteISN_OnlyForConvert = Guid.NewGuid()
                InvNumCode = _ListOfInvNumCodes(i)
                StoredInDb = False
            End If

            ' Before the edit, an existing draft has its draft rows removed. A stored document
            ' being saved as a draft has its FA rows removed through InnerDelete. Neither call
            ' deletes the document itself, since IsDeleteDocument is False.
            If StoredInDb Then
                If IsDraftOrDeleted Then
                    InnerDeleteDraft(False, False)
                ElseIf sr.MakeDraft Then
                    InnerDelete(False, False)
                End If

                Using CommandEditFAInvNum As New SqlCommand()
                    With CommandEditFAInvNum
                        .Connection = BOS.Connection()
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "asp_editFAInvNum"

                        ' @Base selects the row to edit. The code is not a parameter here, so
                        ' renaming goes through EditOnlyInvNumCode.
                        .Parameters.Add("@Base", SqlDbType.UniqueIdentifier).Value = ISN
                        .Parameters.Add("@Card", SqlDbType.NVarChar, 8).Value = _Card
                        .Parameters.Add("@Caption", SqlDbType.NVarChar, 255).Value = _Caption
                        .Parameters.Add("@FullCaption", SqlDbType.NVarChar, 255).Value = _FullCaption
                        .Parameters.Add("@Type", SqlDbType.NChar, 3).Value = _Type
                        .Parameters.Add("@Group", SqlDbType.NChar, 2).Value = _Group
                        .Parameters.Add("@PurchaseMode", SqlDbType.Char, 1).Value = _FAPurchaseMode
                        .Parameters.Add("@DateIn", SqlDbType.SmallDateTime).Value = _DateIn
                        .Parameters.Add("@Maker", SqlDbType.NVarChar, 50).Value = _Maker
                        .Parameters.Add("@VATType", SqlDbType.Char, 1).Value = VATType
                        .Parameters.Add("@MakeYear", SqlDbType.SmallInt).Value = _MakeYear
                        .Parameters.Add("@SerialNum", SqlDbType.NVarChar, 20).Value = _SerialNum
                        .Parameters.Add("@Passport", SqlDbType.NVarChar, 25).Value = _Passport
                        .Parameters.Add("@Brand", SqlDbType.NVarChar, 20).Value = _Brand
                        With .Parameters.Add("@ExpDate", SqlDbType.SmallDateTime)
                            If Not _ExpDate.HasValue Then
                                .Value = DBNull.Value
                            Else
                                .Value = _ExpDate.Value
                            End If
                        End With
                        .Parameters.Add("@PartAcc", SqlDbType.NVarChar, 12).Value = _PartnerSyntAcc

                        ' @RowCount 0 means no row was updated for this @Base, which is reported
                        ' as DocChanged.
                        .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                        .ExecuteNonQuery()

                        If CInt(.Parameters("@RowCount").Value) = 0 Then
                            Throw New ASException(Core.Resources.DocChanged)
                        End If

                    End With
                End Using
            ElseIf BOS.ConvertMode Then
                ' Convert mode remaps VATType before the update. "3" is tested first, so a "2"
                ' becomes "3" and is not moved on to "4" in the same call.
                If VATType = "3" Then
                    VATType = "4"
                ElseIf VATType = "2" Then
                    VATType = "3"
                End If
                Using CommandEditFAInvNum As New SqlCommand()
                    With CommandEditFAInvNum
                        .Connection = BOS.Connection()
                        ' Convert mode writes only fBASE, fEXPDATE, fPARTACC and fVATTYPE,
                        ' matching on InvNumID. Other columns keep their values, and no row count
                        ' is checked.
                        .CommandText = " UPDATE FAINVNUM " & " SET fBASE = @Base " & "   , fEXPDATE = @ExpDate " & "   , fPARTACC = @PartAcc " & "   , fVATTYPE = @VATType " & " WHERE fINVNUMID = @InvNumID "

                        .Parameters.Add("@InvNumID", SqlDbType.Int).Value = InvNumID
                        With .Parameters.Add("@ExpDate", SqlDbType.SmallDateTime)
                            If Not _ExpDate.HasValue Then
                                .Value = DBNull.Value
                            Else
                                .Value = _ExpDate.Value
                            End If
                        End With
                        .Parameters.Add("@PartAcc", SqlDbType.NVarChar, 12).Value = _PartnerSyntAcc
                        .Parameters.Add("@VATType", SqlDbType.Char, 1).Value = VATType
                        .Parameters.Add("@Base", SqlDbType.UniqueIdentifier).Value = ISN

                        .ExecuteNonQuery()
                    End With
                End Using
            Else
                ' Insert path. @Status 2 means the code already exists: _InvNumID is reset to -1
                ' and an exception follows. Any other status reads the new ID from @InvNumID.
                Using CommandAddFAInvNum As New SqlCommand()
                    With CommandAddFAInvNum
                        .Connection = BOS.Connection()
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "asp_addFAInvNum"

                        .Parameters.Add("@InvNumCode", SqlDbType.NVarChar, 12).Value = _InvNumCode
                        .Parameters.Add("@Card", SqlDbType.NVarChar, 8).Value = _Card
                        .Parameters.Add("@Caption", SqlDbType.NVarChar, 255).Value = _Caption
                        .Parameters.Add("@FullCaption", SqlDbType.NVarChar, 255).Value = _FullCaption
                        .Parameters.Add("@Type", SqlDbType.NChar, 3).Value = _Type
                        .Parameters.Add("@Group", SqlDbType.NChar, 2).Value = _Group
                        .Parameters.Add("@PurchaseMode", SqlDbType.Char, 1).Value = _FAPurchaseMode
                        .Parameters.Add("@DateIn", SqlDbType.SmallDateTime).Value = _DateIn
                        .Parameters.Add("@Maker", SqlDbType.NVarChar, 50).Value = _Maker
                        .Parameters.Add("@VATType", SqlDbType.Char, 1).Value = VATType
                        .Parameters.Add("@MakeYear", SqlDbType.SmallInt).Value = _MakeYear
                        .Parameters.Add("@SerialNum", SqlDbType.NVarChar, 20).Value = _SerialNum
                        .Parameters.Add("@Passport", SqlDbType.NVarChar, 25).Value = _Passport
                        .Parameters.Add("@Brand", SqlDbType.NVarChar, 20).Value = _Brand
                        With .Parameters.Add("@ExpDate", SqlDbType.SmallDateTime)
                            If Not _ExpDate.HasValue Then
                                .Value = DBNull.Value
                            Else
                                .Value = _ExpDate.Value
                            End If
                        End With
                        .Parameters.Add("@PartAcc", SqlDbType.NVarChar, 12).Value = _PartnerSyntAcc
                        .Parameters.Add("@Base", SqlDbType.UniqueIdentifier).Value = ISN

                        .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                        .Parameters.Add("@InvNumID", SqlDbType.Int).Direction = ParameterDirection.Output
                        .ExecuteNonQuery()

                        Dim Status = CInt(.Parameters("@Status").Value)
                        Dim IdInvNumID As Integer = -1
                        If Status <> 2 Then
                            IdInvNumID = CInt(.Parameters("@InvNumID").Value)
                        End If
                        _InvNumID = IdInvNumID

                        If Status = 2 Then
                            Throw New ASException(String.Format(Core.Resources.RowWithCodeAlreadyExists, _InvNumCode,
                                                                Resources.Resources.FAFixedAsset))
                        End If

                    End With
                End Using
            End If

            ' Non-draft saves push operation, move, calc and AMT rows to FAEngine; drafts go
            ' through StoreToDraft instead.
            If Not sr.MakeDraft Then
                Dim State As String = ""
                Dim FAOpPUR_ID As Long = -1
                Dim FAOpPIO_ID As Long = -1

                ' Edited document: operations are always updated, but move and AMT rows are
                ' rewritten only when an account changed. That case also fetches the current State
                ' for UpdateFARestNew.
                If StoredInDb AndAlso Not IsDraftOrDeleted Then

                    FAEngine.UpdateFAOperationRow(FAOperList)

                    If isChangeAnyOfSyntAccounts Then

                        For Each FAOper In FAOperList
                            ' The move rows of each operation are updated with the accounts
                            ' assigned at the top of the pass.
                            FAEngine.UpdateFAMoveRow(FAOper.OpID, FAMoveList)
                        Next

                        ' Index 0 is taken as the PUR operation and index 1, when present, as the
                        ' second one, matching the placeholder OpIDs 1 and 2.
                        FAOpPUR_ID = FAOperList(0).OpID
                        If FAOperList.Count = 2 Then
                            FAOpPIO_ID = FAOperList(1).OpID
                        End If

                        For Each FAAMTRow In _FAAMTList
                            FAAMTRow.InvNumID = InvNumID
                            If FAAMTRow.OpID = 1 Then
                                FAAMTRow.OpID = FAOpPUR_ID
                            Else
                                FAAMTRow.OpID = FAOpPIO_ID
                            End If
                        Next

                        FAEngine.UpdateFAAMTRow(_FAAMTList)

                        ' State is taken from the last recorded state of this ID, so
                        ' UpdateFARestNew keeps it.
                        State = BOS.CS().GetFAInvNumLastState(InvNumID).State
                    End If

                Else

                    ' New document: operations are added first, because the move, calc and AMT
                    ' rows need the OpID values read back from FAOperList afterwards. Example: if
                    ' FAOperList(0).OpID reads 57 after the call, every calc and AMT row holding
                    ' placeholder 1 becomes 57.
                    FAEngine.AddFAOperationRow(FAOperList)

                    FAOpPUR_ID = FAOperList(0).OpID
                    If FAOperList.Count = 2 Then
                        FAOpPIO_ID = FAOperList(1).OpID
                    End If

                    ' The move rows receive the InvNumID from the insert above, and are added once
                    ' for each operation.
                    For Each FAMoveRow In _FAMoveList
                        FAMoveRow.InvNumID = InvNumID
                    Next

                    For Each FAOper In FAOperList
                        FAEngine.AddFAMoveRow(FAOper.OpID, FAMoveList)
                    Next

                    For Each FACalcRow In _FACalcList
                        FACalcRow.InvNumID = InvNumID
                        If FACalcRow.OpID = 1 Then
                            FACalcRow.OpID = FAOpPUR_ID
                        Else
                            FACalcRow.OpID = FAOpPIO_ID
                        End If
                    Next
                    FAEngine.AddFACalcRow(_FACalcList)

                    For Each FAAMTRow In _FAAMTList
                        FAAMTRow.InvNumID = InvNumID
                        If FAAMTRow.OpID = 1 Then
                            FAAMTRow.OpID = FAOpPUR_ID
                        Else
                            FAAMTRow.OpID = FAOpPIO_ID
                        End If
                    Next
                    FAEngine.AddFAAMTRow(_FAAMTList)

                    _FAOperList = FAOperList

                    ' State is "2" for the purchase-putting type and "1" otherwise. Marking the
                    ' accounts as changed makes UpdateFARestNew run for every new document.
                    State = If(isChangePartnerAcc, "2", "1")

                    isChangeAnyOfSyntAccounts = True
                    IsReloadFAEngineLists = True
                End If

                ' UpdateFARestNew gets department and employee from the first operation and all
                ' six accounts from the first move row. DocDate serves as every date argument,
                ' together with the current Fin, Tax and DefInc figures.
                If isChangeAnyOfSyntAccounts Then
                    FAEngine.UpdateFARestNew(InvNumID,
                                        DocDate,
                                        State,
                                        FAOperList(0).DepartmentIn,
                                        FAOperList(0).EmplIDRespIn,
                                        FAMoveList(0).BalSyntAccount,
                                        FAMoveList(0).DepSyntAccount,
                                        FAMoveList(0).ExpSyntAccount,
                                        FAMoveList(0).DefIncBalSyntAccount,
                                        FAMoveList(0).DefIncDepSyntAccount,
                                        FAMoveList(0).DefIncExpSyntAccount,
                                        DocDate,
                                        FinBalSum,
                                        _FinIsDepreciate,
                                        FinLiqSum,
                                        FinUslLife,
                                        FinDepSum,
                                        DocDate,
                                        TaxBalSum,
                                        _TaxIsDepreciate,
                                        TaxLiqSum,
                                        TaxUslLife,
                                        TaxDepSum,
                                        DocDate,
                                        DefIncBalSum,
                                        _DefIncIsDepreciate,
                                        DefIncUslLife,
                                        DefIncDepSum,
                                        DocDate,
                                        FinDepSum,
                                        TaxDepSum,
                                        DefIncDepSum)
                End If

            Else
                StoreToDraft()
            End If

            ' CrPartnerID is set to the inventory ID before the base Store of each pass.
            CrPartnerID = InvNumID

            ' The base Store runs once per pass, after the FAINVNUM and FAEngine writes, and the
            ' ID of that pass is then recorded.
            MyBase.Store(sr)
            _ListOfInvNumID.Add(InvNumID)
        Next

        ' After all passes, lists replaced by an insert or a draft save are copied into FAEngine's
        ' four list properties.
        If IsReloadFAEngineLists AndAlso Not BOS.ConvertMode Then
            FAEngine.FAOperList = _FAOperList
            FAEngine.FAMoveList = _FAMoveList
            FAEngine.FACalcList = _FACalcList
            FAEngine.FAAMTList = _FAAMTList
        End If
    End Sub

    ''' <summary>
    ''' Builds "+" followed by the codes separated by spaces and turns it into a condition on
    ''' fINVNUMCODE with StringExtension.CreateListCondition. It throws on the first existing code
    ''' read, naming it; if nothing is found, the batch proceeds.
    ''' </summary>
    Private Sub FAGroupPurchaseValidate()
        Dim ListIF As String = "+"
        For Each Code As String In ListOfInvNumCodes
            ListIF &= " " & Code
        Next

        Using cmd = New SqlCommand()
            cmd.Connection = BOS.Connection
            cmd.CommandText = "SELECT fINVNUMCODE FROM FAINVNUM WHERE " & StringExtension.CreateListCondition(ListIF, "fINVNUMCODE", " ", False)
            Using reader = cmd.ExecuteReader
                If reader.Read() Then
                    Throw New ASException(String.Format(Core.Resources.RowWithCodeAlreadyExists, reader.GetString(0),
                                                        Resources.Resources.FAFixedAsset) & " " &
                                          Resources.Resources.FAGroupPurchaseInvNumErr)
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Writes a draft: one PUR operation dated DocDate, then one calc, one move and one AMT
    ''' specification row in the draft tables, all keyed by the OpID read from the list after
    ''' AddFAOperationRow. The calc row stores the Dep sums in the New columns, which InnerLoad
    ''' reads back for drafts.
    ''' </summary>
    Private Sub StoreToDraft()
        Dim FAOperList = New List(Of FAEngine.FAOperationRow)
        Dim FAOper As New FAEngine.FAOperationRow

        With FAOper
            .Op = "PUR"
            .Date = DocDate
            .DepartmentIn = Department
            .EmplIDRespIn = EmplIDRespIn
        End With
        FAOperList.Add(FAOper)

        FAEngine.AddFAOperationRow(FAOperList)

        Dim OpID = FAOperList(0).OpID

        Dim FACalcRow As New FAEngine.FACalcRow

        With FACalcRow
            ' A unit inserted earlier in the same Store already has its ID. An ID of 0 or less is
            ' looked up by code before it is used as lock key and row key.
            If InvNumID <= 0 Then
                InvNumID = GetInvNumIDFromInvNumCode(BOS, _InvNumCode, Nothing)
            End If

            .InvNumID = InvNumID
            .InvNumCode = InvNumCode

            ' Takes an exclusive, transaction-scoped application lock on "FAInvNum" plus the ID,
            ' the same key InnerValidate uses. The message names the code.
            BOS.AppLock("FAInvNum", InvNumID.ToString(),
                        String.Format(Resources.Resources.FAInvNumResourceLocked, _InvNumCode),
                        "Exclusive", "Transaction", 0, "public")

            .FinBalSum = FinBalSum
            .FinIsDepreciate = FinIsDepreciate
            .FinUslLife = FinUslLife
            .FinLiqSum = _FinLiqSum
            .FinNewDepSum = FinDepSum

            .TaxBalSum = TaxBalSum
            .TaxIsDepreciate = TaxIsDepreciate
            .TaxUslLife = TaxUslLife
            .TaxLiqSum = TaxLiqSum
            .TaxNewDepSum = TaxDepSum
        End With

        FAEngine.AddFADraftREC_RVL_PRT_PUR_PPPRow(OpID, FACalcRow)

        ' The property list is cleared, so the working move list afterwards holds only this draft
        ' row.
        FAMoveList.Clear()

        Dim FAMoveRow = New FAMOV_Movement.FAMoveSpecificationRow(Me)
        FAMoveRow.InvNumID = InvNumID
        FAMoveRow.BalSyntAccount = BalSyntAccount
        FAMoveRow.DepSyntAccount = DepSyntAccount
        FAMoveRow.ExpSyntAccount = ExpSyntAccount

        FAMoveList.Add(FAMoveRow)
        FAEngine.AddFADraftMoveRow(OpID, FAMoveList)

        ' Unlike Store, the draft AMT row is an FAAMT_Amortisation specification row carrying only
        ' the ID and the Exp and DefIncExp accounts.
        Dim FAAMTList = New List(Of FAAMT_Amortisation.FAAmortSpecificationRow)
        Dim FAAMTRow As New FAAMT_Amortisation.FAAmortSpecificationRow(Me)

        With FAAMTRow
            .InvNumID = InvNumID
            .ExpSyntAccount = ExpSyntAccount
            .DefIncExpSyntAccount = DeferredIncomeExpSyntAccount
        End With
        FAAMTList.Add(FAAMTRow)

        FAEngine.AddFADraftAMTRow(OpID, FAAMTList)

        ' The single-PUR list replaces _FAOperList, and the flag makes Store copy the lists back
        ' to FAEngine.
        _FAOperList = FAOperList
        IsReloadFAEngineLists = True
    End Sub

    ''' <summary>
    ''' Starts from the standard entries. When VATType is "1" or "2", it adds one more entry for
    ''' CalcVATAmountByType of FinBalSum, with 2 as the third argument. The debit is
    ''' BOS.Params.DbVATAccount, with the partner code only if that account has Ident and analytics
    ''' only where the account has them. The credit is the partner account and partner code.
    ''' </summary>
    Public Overrides Function GenerateSystemEntries() As List(Of EntriesEngine.EntriesRow)
        Dim newEntriesList As New List(Of EntriesEngine.EntriesRow)

        GenerateSystemEntriesStandart(newEntriesList)

        Dim accRow As Directories.AccountsCacheRow
        With newEntriesList

            If VATType.Inlist("1", "2") Then
                Dim Entry As New EntriesEngine.EntriesRow(Me)
                Entry.SyntAccountCodeDb = BOS.Params.DbVATAccount
                accRow = BOS.Cache.Accounts().GetAccountByCode(Entry.SyntAccountCodeDb, True)
                If accRow IsNot Nothing Then
                    Entry.PartCodeDb = If(accRow.Ident, _PartnerCode, "")
                    ' ParamAnalyticsCount acts as a Boolean here: any non-zero value fills the
                    ' analytics, and a debit account missing from the cache clears them.
                    If ParamAnalyticsCount Then
                        Entry.Analytic1CodeDb = If(accRow.Analytic1, AnalyticGroup1.Trim, "")
                        Entry.Analytic2CodeDb = If(accRow.Analytic2, AnalyticGroup2.Trim, "")
                    End If
                Else
                    If ParamAnalyticsCount Then
                        Entry.Analytic1CodeDb = ""
                        Entry.Analytic2CodeDb = ""
                    End If
                End If
                Entry.CurrCodeDb = BOS.NCC

                Entry.SyntAccountCodeCr = _PartnerSyntAcc
                If ParamAnalyticsCount AndAlso Not String.IsNullOrWhiteSpace(_PartnerSyntAcc) Then
                    accRow = BOS.Cache.Accounts().GetAccountByCode(_PartnerSyntAcc, True)
                    If accRow IsNot Nothing Then
                        Entry.Analytic1CodeCr = If(accRow.Analytic1, AnalyticGroup1.Trim, "")
                        Entry.Analytic2CodeCr = If(accRow.Analytic2, AnalyticGroup2.Trim, "")
                    Else
                        Entry.Analytic1CodeCr = ""
                        Entry.Analytic2CodeCr = ""
                    End If
                End If
                Entry.PartCodeCr = _PartnerCode
                Entry.CurrCodeCr = BOS.NCC
                Entry.SummNCC = BOS.CS().CalcVATAmountByType(_FinBalSum, VATType, 2)
                Entry.SummCurr = Entry.SummNCC
                Entry.Comment = Comment
                Entry.IsSystemGenerated = True
                .Add(Entry)
            End If
        End With

        Return newEntriesList
    End Function

    ''' <summary>
    ''' Builds up to two entries, both in BOS.NCC, with SummCurr equal to SummNCC. The first debits
    ''' BalSyntAccount and credits the partner account for FinBalSum. The second, added only when
    ''' FinDepSum is non-zero, debits ExpSyntAccount and credits DepSyntAccount for FinDepSum.
    ''' Example: FinBalSum 1200 and FinDepSum 300 give entries of 1200 and 300; FinDepSum 0 gives
    ''' one entry.
    ''' </summary>
    Private Sub GenerateSystemEntriesStandart(EntriesBindingList As List(Of EntriesEngine.EntriesRow))

        Dim An1BalSyntAccount As String = ""
        Dim An2BalSyntAccount As String = ""
        Dim An1PartnerSyntAcc As String = ""
        Dim An2PartnerSyntAcc As String = ""

        With EntriesBindingList
            If ParamAnalyticsCount AndAlso Not String.IsNullOrWhiteSpace(BalSyntAccount) Then
                DefineAnalytic1Analytic2ForAccount(BalSyntAccount, An1BalSyntAccount, An2BalSyntAccount)
            End If

            If ParamAnalyticsCount AndAlso Not String.IsNullOrWhiteSpace(_PartnerSyntAcc) Then
                DefineAnalytic1Analytic2ForAccount(_PartnerSyntAcc, An1PartnerSyntAcc, An2PartnerSyntAcc)
            End If

            Dim Entry As New EntriesEngine.EntriesRow(Me)
            Entry.SyntAccountCodeDb = BalSyntAccount
            Entry.PartCodeDb = ""
            Entry.Analytic1CodeDb = An1BalSyntAccount
            Entry.Analytic2CodeDb = An2BalSyntAccount
            Entry.CurrCodeDb = BOS.NCC

            Entry.SyntAccountCodeCr = _PartnerSyntAcc
            Entry.PartCodeCr = _PartnerCode
            Entry.Analytic1CodeCr = An1PartnerSyntAcc
            Entry.Analytic2CodeCr = An2PartnerSyntAcc
            Entry.CurrCodeCr = BOS.NCC

            Entry.SummNCC = FinBalSum
            Entry.SummCurr = Entry.SummNCC
            Entry.Comment = Comment
            Entry.IsSystemGenerated = True
            .Add(Entry)

            If FinDepSum <> 0 Then
                ' The four analytic variables are reused for the Exp and Dep accounts, so they are
                ' reset first. Otherwise a blank Exp or Dep account would carry the first entry's
                ' codes.
                An1BalSyntAccount = ""
                An2BalSyntAccount = ""
                An1PartnerSyntAcc = ""
                An2PartnerSyntAcc = ""

                If ParamAnalyticsCount AndAlso Not String.IsNullOrWhiteSpace(_ExpSyntAccount) Then
                    DefineAnalytic1Analytic2ForAccount(_ExpSyntAccount, An1BalSyntAccount, An2BalSyntAccount)
                End If

                If ParamAnalyticsCount AndAlso Not String.IsNullOrWhiteSpace(_DepSyntAccount) Then
                    DefineAnalytic1Analytic2ForAccount(_DepSyntAccount, An1PartnerSyntAcc, An2PartnerSyntAcc)
                End If

                Entry = New EntriesEngine.EntriesRow(Me)
                Entry.SyntAccountCodeDb = _ExpSyntAccount
                Entry.PartCodeDb = ""
                Entry.Analytic1CodeDb = An1BalSyntAccount
                Entry.Analytic2CodeDb = An2BalSyntAccount
                Entry.CurrCodeDb = BOS.NCC

                Entry.SyntAccountCodeCr = _DepSyntAccount
                Entry.PartCodeCr = ""
                Entry.Analytic1CodeCr = An1PartnerSyntAcc
                Entry.Analytic2CodeCr = An2PartnerSyntAcc
                Entry.CurrCodeCr = BOS.NCC

                Entry.SummNCC = FinDepSum
                Entry.SummCurr = Entry.SummNCC
                Entry.Comment = Comment
                Entry.IsSystemGenerated = True
                .Add(Entry)
            End If
        End With
    End Sub

    ''' <summary>
    ''' For each analytic the account is flagged for, returns the trimmed AnalyticGroup1 or
    ''' AnalyticGroup2 of this document. Unflagged analytics, or an account missing from the cache,
    ''' give empty strings.
    ''' </summary>
    Private Sub DefineAnalytic1Analytic2ForAccount(account As String, ByRef analytic1Code As String, ByRef analytic2Code As String)
        Dim AccRow As Directories.AccountsCacheRow = BOS.Cache.Accounts().GetAccountByCode(account, True)
        If AccRow IsNot Nothing Then
            analytic1Code = If(AccRow.Analytic1, AnalyticGroup1.Trim, "")
            analytic2Code = If(AccRow.Analytic2, AnalyticGroup2.Trim, "")
        Else
            analytic1Code = ""
            analytic2Code = ""
        End If
    End Sub

    ''' <summary>
    ''' The clone starts from the plain constructor, and CopyDoc then overwrites its FinIsDepreciate
    ''' and partner account. InvNumID, InvNumCode, Group, FAPurchaseMode, the DefInc fields and the
    ''' row lists are not copied.
    ''' </summary>
    Friend Overrides Function Clone() As Document

        Dim clonedDoc As New InvNum(BOS)
        CopyDoc(clonedDoc)
        Return clonedDoc

    End Function

    Protected Sub CopyDoc(clonedDoc As InvNum)
        With clonedDoc
            .Card = Card
            .Caption = Caption
            .FullCaption = FullCaption
            .Type = Type
            .PartnerCode = PartnerCode
            .PartnerSyntAcc = PartnerSyntAcc
            .Department = Department
            .ResponsePersonCode = ResponsePersonCode
            .DateIn = DateIn
            .DocNum = DocNum

            .Maker = Maker
            .MakeYear = MakeYear
            .SerialNum = SerialNum
            .Passport = Passport
            .Brand = Brand
            .Description = Description
            .BalSyntAccount = BalSyntAccount
            .DepSyntAccount = DepSyntAccount
            .ExpSyntAccount = ExpSyntAccount
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2
            .ExpDate = ExpDate
            .InvoiceNumber = InvoiceNumber
            .InvoiceDate = InvoiceDate
            .VATType = VATType
            .FinUslLife = FinUslLife
            .FinBalSum = FinBalSum
            .FinDepSum = FinDepSum
            .FinLiqSum = FinLiqSum
            .FinIsDepreciate = FinIsDepreciate
            .TaxUslLife = TaxUslLife
            .TaxBalSum = TaxBalSum
            .TaxDepSum = _TaxDepSum
            .TaxLiqSum = _TaxLiqSum
            .TaxIsDepreciate = TaxIsDepreciate

            ' Entries are copied only when the parameter allows it, the entries were edited by
            ' hand and stored ones exist. Each entry is cloned against the new document.
            If BOS.Params.CopyDocumentEntries AndAlso
                    EntryState = EntryStates.ManualEdited AndAlso GetStoredEntriesList.Count > 0 Then
                For Each Entry In GetStoredEntriesList
                    .AddNewEntry(Entry.Clone(clonedDoc))
                Next
            End If
        End With
    End Sub

    Private Sub ValidateDelete()
        Using cmd = New SqlCommand()
            With cmd
                .Connection = BOS.Connection
                .CommandTimeout = Me.BOS.ReportQueryTimeout

                .CommandText = " IF EXISTS(SELECT * FROM FASTOCKTAKINGLIST " &
                                " WHERE fINVNUMID = @InvNumID) " &
                                " SELECT 1 ELSE SELECT 0 "
                .Parameters.Add("@InvNumID", SqlDbType.Int).Value = _InvNumID
                If CShort(.ExecuteScalar) > 0 Then
                    Throw New ASException(
                        String.Format(Resources.Resources.ExistDocumentWithSpecifiedInventoryCard,
                                      _InvNumCode, Resources.Resources.FAStockTaking))
                End If

                .CommandText = " IF EXISTS(SELECT * FROM MTINVOICELIST " &
                                " WHERE fITEMTYPE = @ItemType AND fITEMID = @InvNumID) " &
                                " SELECT 1 ELSE SELECT 0 "
                ' The item type is sent as the enum's numeric value in text form, for the
                ' one-character fITEMTYPE parameter.
                .Parameters.Add("@ItemType", SqlDbType.Char, 1).Value = CStr(CInt(InvoiceRowType.FixedAssets))
                If CShort(.ExecuteScalar) > 0 Then
                    Throw New ASException(
                        String.Format(Resources.Resources.ExistDocumentWithSpecifiedInventoryCard,
                                      _InvNumCode, Core.Resources.Invoice))
                End If

                ' Clearing drops @ItemType, which the draft queries do not use, and @InvNumID is
                ' then added back.
                .Parameters.Clear()
                .Parameters.Add("@InvNumID", SqlDbType.Int).Value = _InvNumID

                .CommandText = " IF EXISTS(SELECT * FROM FADRAFTCALCLIST AS DRAFT " &
                                " WHERE fINVNUMID = @InvNumID) " &
                                " SELECT 1 ELSE SELECT 0 "
                If CShort(.ExecuteScalar) > 0 Then
                    Throw New ASException(
                        String.Format(Resources.Resources.ExistTypeOfDocumentWithSpecifiedInventoryCard,
                                      _InvNumCode, Resources.Resources.FASTROp,
                                      Resources.Resources.DraftOrDeleted))
                End If

                Dim InnerJoinByBase As String = ""
                ' For a draft or deleted document, the move, FADRAFT5DOCS and AMT checks join
                ' FAOPERATIONS and ignore operations whose fISN is this document's ISN, so its own
                ' draft rows do not count. The calc check above has no such join, so any draft
                ' calc row blocks deletion.
                If IsDraftOrDeleted Then
                    InnerJoinByBase = "   INNER JOIN FAOPERATIONS AS OPER " &
                                        "           ON (OPER.fOPID = DRAFT.fOPID " &
                                        "               AND NOT OPER.fISN = @ISN) "
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                End If

                .CommandText = " IF EXISTS(SELECT *  FROM FADRAFTMOVELIST AS DRAFT " & InnerJoinByBase &
                                " WHERE fINVNUMID = @InvNumID) " &
                                " SELECT 1 ELSE SELECT 0 "
                If CShort(.ExecuteScalar) > 0 Then
                    Throw New ASException(
                        String.Format(Resources.Resources.ExistTypeOfDocumentWithSpecifiedInventoryCard,
                                      _InvNumCode, Resources.Resources.FAMOVOp,
                                      Resources.Resources.DraftOrDeleted))
                End If

                .CommandText = " IF EXISTS(SELECT * FROM FADRAFT5DOCS AS DRAFT " & InnerJoinByBase &
                                " WHERE fINVNUMID = @InvNumID) " &
                                " SELECT 1 ELSE SELECT 0 "
                If CShort(.ExecuteScalar) > 0 Then
                    Throw New ASException(
                        String.Format(Resources.Resources.ExistTypeOfDocumentWithSpecifiedInventoryCard,
                                      _InvNumCode, Resources.Resources.FARECOp,
                                      Resources.Resources.DraftOrDeleted))
                End If

                .CommandText = " IF EXISTS(SELECT * FROM FADRAFTAMTLIST AS DRAFT " & InnerJoinByBase &
                                " WHERE fINVNUMID = @InvNumID) " &
                                " SELECT 1 ELSE SELECT 0 "
                If CShort(.ExecuteScalar) > 0 Then
                    Throw New ASException(
                        String.Format(Resources.Resources.ExistTypeOfDocumentWithSpecifiedInventoryCard,
                                      _InvNumCode, Resources.Resources.FAAMTOp,
                                      Resources.Resources.DraftOrDeleted))
                End If

            End With
        End Using
    End Sub

    ''' <summary>
    ''' Drafts and deleted documents go through InnerDeleteDraft, active ones through InnerDelete.
    ''' IsFullDelete also removes the FAINVNUM row.
    ''' </summary>
    Public Overrides Sub Delete(Optional IsFullDelete As Boolean = False)
        If IsDraftOrDeleted Then
            InnerDeleteDraft(IsFullDelete)
        Else
            InnerDelete(IsFullDelete)
        End If
    End Sub

    ''' <summary>
    ''' With IsDeleteDocument True, as from Delete, it removes the FA rows, checks references,
    ''' deletes the base document and, for a non-full delete, re-stores it through StoreToDraft.
    ''' With False, as from Store when saving as draft, only the FA rows and the FAEngine
    ''' transactions are removed.
    ''' </summary>
    Private Sub InnerDelete(IsFullDelete As Boolean, Optional IsDeleteDocument As Boolean = True)

        ' Runs first, so the lock is held and the rest row removed before the reference checks and
        ' the base delete.
        ValidateAndRemoveFromFATables()

        If IsDeleteDocument Then
            ValidateDelete()
            MyBase.Delete(IsFullDelete)
            If IsFullDelete Then
                DeleteFromFAInvNum()
            End If
        Else
            FAEngine.DeleteTrans(True, -1)
        End If

        If IsDeleteDocument AndAlso Not IsFullDelete Then
            StoreToDraft()
        End If
    End Sub

    ''' <summary>
    ''' Reference checks run only for a full delete; a non-full delete of a draft only calls the
    ''' base Delete. With IsDeleteDocument False, only FAEngine.DeleteTrans runs.
    ''' </summary>
    Private Sub InnerDeleteDraft(IsFullDelete As Boolean, Optional IsDeleteDocument As Boolean = True)
        If IsDeleteDocument Then
            If IsFullDelete Then
                ValidateDelete()
            End If
            MyBase.Delete(IsFullDelete)
            If IsFullDelete Then
                DeleteFromFAInvNum()
            End If
        Else
            FAEngine.DeleteTrans(True, -1)
        End If
    End Sub

    ''' <summary>
    ''' Takes the lock and, for active documents, removes the row through asp_deleteFARest. A row
    ''' count of 0 is reported as RowChangedWhenDeleted.
    ''' </summary>
    Private Sub ValidateAndRemoveFromFATables()
        InnerValidate()
        If Not IsDraftOrDeleted Then
            Using CommandFARestDelete As New SqlCommand()
                With CommandFARestDelete
                    .Connection = BOS.Connection()
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_deleteFARest"

                    .Parameters.Add("@InvNumID", SqlDbType.Int).Value = _InvNumID

                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                    .ExecuteNonQuery()

                    If CInt(.Parameters("@RowCount").Value) = 0 Then
                        Throw New ASException(Core.Resources.RowChangedWhenDeleted)
                    End If

                End With
            End Using
        End If
    End Sub

    Private Sub DeleteFromFAInvNum()
        Using CommandFAInvNumDelete As New SqlCommand()
            With CommandFAInvNumDelete
                .Connection = BOS.Connection()
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@InvNumID", SqlDbType.Int).Value = _InvNumID

                .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                .CommandText = "asp_deleteFAInvNum"
                .ExecuteNonQuery()

                If CInt(.Parameters("@RowCount").Value) = 0 Then
                    Throw New ASException(Core.Resources.RowChangedWhenDeleted)
                End If

            End With
        End Using
    End Sub

    ''' <summary>
    ''' Locks the number exclusively for the transaction, keyed on the ID as in StoreToDraft. For
    ''' active documents it then runs ValidateDeleteDocByInvNumID.
    ''' </summary>
    Private Sub InnerValidate()
        BOS.AppLock("FAInvNum", InvNumID.ToString(),
                            String.Format(Resources.Resources.FAInvNumResourceLocked, InvNumCode),
                            "Exclusive", "Transaction", 0, "public")
        If Not IsDraftOrDeleted Then
            BOS.CS().ValidateDeleteDocByInvNumID(InvNumID, _InvNumCode, Me)
        End If
    End Sub

    Public Sub EditOnlyInvNumCode(ByVal NewInvNumCode As String)

        Using CommandEditOnlyFAInvNumCode As New SqlCommand()
            With CommandEditOnlyFAInvNumCode
                .Connection = BOS.Connection()
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_EditOnlyInvNumCode"

                .Parameters.Add("@InvNumID", SqlDbType.Int).Value = _InvNumID
                .Parameters.Add("@NewInvNumCode", SqlDbType.NVarChar, 12).Value = NewInvNumCode

                .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                .ExecuteNonQuery()

                If CInt(.Parameters("@Status").Value) = 2 Then
                    Throw New ASException(String.Format(Core.Resources.RowWithCodeAlreadyExists,
                                                        NewInvNumCode, Resources.Resources.FAInvNum))
                End If

                If CInt(.Parameters("@RowCount").Value) = 0 Then
                    Throw New ASException(Core.Resources.RowChangedWhenEdited)
                End If

            End With
        End Using

        MyBase.Store(New StoreRequest With {.MakeDraft = IsDraftOrDeleted, .StoreMode = StoreMode.WithoutValidation})
        WriteToLog(DocumentLogOp.EditedOnlyCodeOfDirectories,
                   Core.Resources.OldCode & " - " & _InvNumCode & ", " &
                   Core.Resources.NewCode & " - " & NewInvNumCode, False)
        _InvNumCode = NewInvNumCode
    End Sub

#Region "Экспорт"

    ''' <summary>
    ''' Exports a single Exchange.InvNum filled by CopyDocForExport.
    ''' </summary>
    Public Overrides Function PrepareToExport() As Core.Exchange.ExchangeBase()
        Dim DocInvNumInner = New Exchange.InvNum

        CopyDocForExport(DocInvNumInner)

        Return New Core.Exchange.ExchangeBase() {DocInvNumInner}
    End Function

    ''' <summary>
    ''' Renames some fields on export: Caption to Name, FullCaption to LongName, FinUslLife to
    ''' FinUsefulLife, TaxUslLife to TaxUsefulLife. ExpDate is set only when present. IsDraft takes
    ''' IsDraftOrDeleted while IsDeleted is sent separately. DocHasSystemEntries is True for the two
    ''' SystemGenerated entry states, and attachments are exported by ISN.
    ''' </summary>
    Protected Sub CopyDocForExport(DocInvNumInner As Exchange.InvNum)
        With DocInvNumInner
            .InvNumCode = Me.InvNumCode
            .Name = Me.Caption
            .LongName = Me.FullCaption
            .Card = Me.Card
            .Type = Me.Type
            .DateIn = Me.DateIn
            .DocNum = Me.DocNum
            .PartnerCode = Me.PartnerCode
            .PartnerAccount = Me.PartnerSyntAcc
            .InvoiceNumber = Me.InvoiceNumber
            .InvoiceDate = Me.InvoiceDate
            .Department = Me.Department
            .ResponsePersonCode = Me.ResponsePersonCode
            If Me.ExpDate.HasValue Then
                .ExpDate = Me.ExpDate
            End If
            .VATType = Me.VATType
            .BalSyntAccount = Me.BalSyntAccount
            .DepSyntAccount = Me.DepSyntAccount
            .ExpSyntAccount = Me.ExpSyntAccount
            .AnalyticGroup1 = Me.AnalyticGroup1
            .AnalyticGroup2 = Me.AnalyticGroup2
            .MakeYear = Me.MakeYear
            .SerialNum = Me.SerialNum
            .Passport = Me.Passport
            .Brand = Me.Brand
            .Description = Me.Description
            .Maker = Me.Maker
            .FinUsefulLife = Me.FinUslLife
            .FinBalSum = Me.FinBalSum
            .FinDepSum = Me.FinDepSum
            .FinLiqSum = Me.FinLiqSum
            .FinIsDepreciate = Me.FinIsDepreciate
            .TaxUsefulLife = Me.TaxUslLife
            .TaxBalSum = Me.TaxBalSum
            .TaxDepSum = Me.TaxDepSum
            .TaxLiqSum = Me.TaxLiqSum
            .TaxIsDepreciate = Me.TaxIsDepreciate
            .IsDraft = Me.IsDraftOrDeleted
            .IsDeleted = Me.IsDeleted
            .Attachments = New Core.Attachments.AttachmentsManager(Me.BOS).PrepareToExport(Me.ISN)
            .DocHasSystemEntries = Me.EntryState.Inlist(EntryStates.SystemGenerated_Draft, EntryStates.SystemGenerated_Processed)
            .ManualEntriesList = Me.GetManualEntriesList()
        End With
    End Sub

    ''' <summary>
    ''' Allows every attachment type.
    ''' </summary>
    Public Overrides Function AttachmentsTypes() As AttachType
        Return AttachType.All
    End Function

#End Region

End Class
