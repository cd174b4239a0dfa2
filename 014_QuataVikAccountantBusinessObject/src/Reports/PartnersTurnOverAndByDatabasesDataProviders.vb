' Builds partner turnover report rows, one per partner, account and currency, each holding a
' starting remainder, debit and credit turnovers and an ending remainder in both NCC and currency
' amounts. PartnersTurnOverDataProvider builds the SQL command in MakeSQLCommand, caches column
' ordinals in BeforeFillRows and maps each reader row in ProcessDataReaderRow. In OldVersion mode
' the amounts are filled afterwards by AfterFillRows, which also drops filtered rows. The two
' ByDatabases providers override FillData to run a child provider against each listed database,
' append its rows and log out, and they leave AfterFillRows empty so the merged rows are not
' processed again.
Imports QuataVik.Core
Imports QuataVik.Core.MetaData
Imports System.Data.SqlClient

Namespace Reports
    ''' <summary>
    ''' Provider for partner turnovers in the database of the BusinessObjectsServer given to the
    ''' constructor, with two modes chosen by OldVersion.
    ''' </summary>
    Public Class PartnersTurnOverDataProvider
        Inherits DataProviderBase(Of PartnersTurnOverDataProvider.DataRow, BusinessObjectsServer)

        ''' <summary>
        ''' DateBegin and DateEnd bound the report period; the new-version command receives them
        ''' directly, while the old version passes them per row to GetTurnFullByPartner in
        ''' AfterFillRows.
        ''' </summary>
        Private _DateBegin As System.DateTime
        <DataProviderParameter("DateBegin")>
        Public Property DateBegin() As System.DateTime
            Get
                Return Me._DateBegin
            End Get
            Set(ByVal value As System.DateTime)
                Me._DateBegin = value
            End Set
        End Property
        Private _DateEnd As System.DateTime
        <DataProviderParameter("DateEnd")>
        Public Property DateEnd() As System.DateTime
            Get
                Return Me._DateEnd
            End Get
            Set(ByVal value As System.DateTime)
                Me._DateEnd = value
            End Set
        End Property
        ''' <summary>
        ''' These filter strings default to empty and are handed unchanged to the command builder in
        ''' both modes.
        ''' </summary>
        Private _PartnerGroup As String = String.Empty
        <DataProviderParameter("PartnerGroup")>
        Public Property PartnerGroup() As String
            Get
                Return Me._PartnerGroup
            End Get
            Set(ByVal value As String)
                Me._PartnerGroup = value
            End Set
        End Property
        Private _PartnerCode As String = String.Empty
        <DataProviderParameter("PartnerCode")>
        Public Property PartnerCode() As String
            Get
                Return Me._PartnerCode
            End Get
            Set(ByVal value As String)
                Me._PartnerCode = value
            End Set
        End Property
        Private _AccountCode As String = String.Empty
        <DataProviderParameter("AccountCode")>
        Public Property AccountCode() As String
            Get
                Return Me._AccountCode
            End Get
            Set(ByVal value As String)
                Me._AccountCode = value
            End Set
        End Property
        Private _CurrCode As String = String.Empty
        <DataProviderParameter("CurrCode")>
        Public Property CurrCode() As String
            Get
                Return Me._CurrCode
            End Get
            Set(ByVal value As String)
                Me._CurrCode = value
            End Set
        End Property

        Private _ReportCurrTypes As String = String.Empty
        <DataProviderParameter("ReportCurrTypes")>
        Public Property ReportCurrTypes() As String
            Get
                Return Me._ReportCurrTypes
            End Get
            Set(ByVal value As String)
                Me._ReportCurrTypes = value
            End Set
        End Property

        Private _SyntAccBalanceTypes As String = String.Empty
        <DataProviderParameter("SyntAccBalanceTypes")>
        Public Property SyntAccBalanceTypes() As String
            Get
                Return Me._SyntAccBalanceTypes
            End Get
            Set(ByVal value As String)
                Me._SyntAccBalanceTypes = value
            End Set
        End Property

        ''' <summary>
        ''' In new-version mode this flag is passed to the command; in old-version mode
        ''' AfterFillRows uses it to drop rows whose NCC start and end remainders and NCC turnovers
        ''' are all zero.
        ''' </summary>
        Private _ShowNullRows As Boolean
        <DataProviderParameter("ShowNullRows")>
        Public Property ShowNullRows() As Boolean
            Get
                Return Me._ShowNullRows
            End Get
            Set(ByVal value As Boolean)
                Me._ShowNullRows = value
            End Set
        End Property

        ''' <summary>
        ''' Selects the flow: True means the command only lists partner/account/currency
        ''' combinations and AfterFillRows fetches the figures; False means the command returns the
        ''' figures and ProcessDataReaderRow derives the remainders.
        ''' </summary>
        Private _OldVersion As Boolean
        <DataProviderParameter("OldVersion")>
        Public Property OldVersion() As Boolean
            Get
                Return Me._OldVersion
            End Get
            Set(ByVal value As Boolean)
                Me._OldVersion = value
            End Set
        End Property

        ''' <summary>
        ''' remRepCurr and selectedRows are only consulted by the old-version filter in
        ''' AfterFillRows.
        ''' </summary>
        Public Sub New(ByVal bos As BusinessObjectsServer, Optional ByVal remRepCurr As Boolean = False, Optional ByVal selectedRows As List(Of ListOfSelectedSyntheticAccAndAnalyticAndCurrCode) = Nothing)
            MyBase.New(bos)
            ' The row schema comes from the DataRow properties and is extended with the XML
            ' columns of the "Partner" document extension, tied to the "Body" property that
            ' ProcessDataReaderRow copies from the cached partner.
            Me.Schema = New ExtendableRowSchema(GetType(PartnersTurnOverDataProvider.DataRow))
            Me.Schema.AddXMLColumns(bos.MetaDataInfo.GetDocumentExtensionDefinition("Partner"), "Body", "")

            Me.LockMode = Core.LockReplacmentMode.RepeatableRead
            _remRepCurr = remRepCurr
            _selectedRows = selectedRows
            ' A supplied list, even an empty one, turns the selection filter on; with an empty
            ' list no account can match, so every row is removed in old-version mode.
            _isSelectedRows = (_selectedRows IsNot Nothing)
        End Sub

        Protected Overrides Function MakeSQLCommand() As SqlClient.SqlCommand
            ' The partner cache is refreshed before the query so the GetPartnerByID lookups in
            ' ProcessDataReaderRow see partners the query may return.
            BOS.Cache.Partners.ReloadIfNecessary()
            Dim command As SqlCommand

            If OldVersion Then
                ' The old-version command takes no dates and gets False as its last argument; row
                ' amounts are fetched later in AfterFillRows.
                command = BOS.CS.CreateRSForPartRemAndTurnOver(AccountCode,
                                                            PartnerCode,
                                                            CurrCode,
                                                            PartnerGroup,
                                                            ReportCurrTypes,
                                                            SyntAccBalanceTypes,
                                                            False)
            Else
                ' The new-version command takes the period and ShowNullRows, so null-row filtering
                ' happens in the query rather than in AfterFillRows.
                command = BOS.CS.CreateRSForPartTurnOver(DateBegin,
                                                    DateEnd,
                                                    AccountCode,
                                                    PartnerCode,
                                                    CurrCode,
                                                    PartnerGroup,
                                                    ReportCurrTypes,
                                                    SyntAccBalanceTypes,
                                                    ShowNullRows)
            End If
            Return command
        End Function

        ''' <summary>
        ''' Column ordinals set once by BeforeFillRows and read for every row by
        ''' ProcessDataReaderRow; the turnover and remainder ordinals are only set in new-version
        ''' mode and stay 0 otherwise.
        ''' </summary>
        Private fPartIDOrdinal As Integer
        Private fPartCodeOrdinal As Integer
        Private fPartCaptionOrdinal As Integer
        Private fAccOrdinal As Integer
        Private fOffBalanceOrdinal As Integer
        Private fCurrCodeOrdinal As Integer
        Private fAccTypeOrdinal As Integer
        Private fTurnDbOrdinal As Integer
        Private fTurnDbCurOrdinal As Integer
        Private fTurnCrOrdinal As Integer
        Private fTurnCrCurOrdinal As Integer
        Private fRemOrdinal As Integer
        Private fCurRemOrdinal As Integer

        ''' <summary>
        ''' Copies of the constructor arguments that drive the old-version selection filter.
        ''' </summary>
        Private ReadOnly _remRepCurr As Boolean
        Private ReadOnly _selectedRows As List(Of ListOfSelectedSyntheticAccAndAnalyticAndCurrCode)
        Private ReadOnly _isSelectedRows As Boolean

        ''' <summary>
        ''' Looking up ordinals once avoids name lookups per row; GetOrdinal throws when a column is
        ''' absent, which is why the six amount columns are only requested when the new-version
        ''' result set contains them.
        ''' </summary>
        Protected Overrides Sub BeforeFillRows(ByVal reader As SqlClient.SqlDataReader)
            With reader
                fPartIDOrdinal = .GetOrdinal("fPARTID")
                fPartCodeOrdinal = .GetOrdinal("fPARTCODE")
                fPartCaptionOrdinal = .GetOrdinal("fPARTCAPTION")
                fAccOrdinal = .GetOrdinal("fACC")
                fOffBalanceOrdinal = .GetOrdinal("fOFFBALANCE")
                fCurrCodeOrdinal = .GetOrdinal("fCUR")
                fAccTypeOrdinal = .GetOrdinal("fACCTYPE")
                If Not Me.OldVersion Then
                    fTurnDbOrdinal = .GetOrdinal("fTURNDB")
                    fTurnDbCurOrdinal = .GetOrdinal("fTURNDBCUR")
                    fTurnCrOrdinal = .GetOrdinal("fTURNCR")
                    fTurnCrCurOrdinal = .GetOrdinal("fTURNCRCUR")
                    fRemOrdinal = .GetOrdinal("fREM")
                    fCurRemOrdinal = .GetOrdinal("fCURREM")
                End If
            End With
        End Sub

        ''' <summary>
        ''' Maps one reader row to a DataRow, attaches the cached partner and, in new-version mode,
        ''' derives start remainders from the closing remainder and turnovers.
        ''' </summary>
        Protected Overrides Sub ProcessDataReaderRow(ByVal reader As SqlClient.SqlDataReader)
            Dim Row As PartnersTurnOverDataProvider.DataRow = New PartnersTurnOverDataProvider.DataRow(Schema)

            Row.PartID = reader.GetInt32(fPartIDOrdinal)
            ' GetString and GetBoolean throw on database nulls, so these columns must be non-null
            ' in the result set.
            Row.PartCode = reader.GetString(fPartCodeOrdinal)
            Row.PartCaption = reader.GetString(fPartCaptionOrdinal)
            Row.AccountCode = reader.GetString(fAccOrdinal)
            Row.CurrCode = reader.GetString(fCurrCodeOrdinal)
            Row.AccType = reader.GetString(fAccTypeOrdinal)
            Row.OffBalance = reader.GetBoolean(fOffBalanceOrdinal)
            Row.Partner = BOS.Cache.Partners.GetPartnerByID(Row.PartID, False)
            Row.Body = Row.Partner.Body
            ' Tags the row with its source database, which lets rows merged by the ByDatabases
            ' provider be told apart.
            Row.DatabaseName = BOS.DatabaseName
            If Not Me.OldVersion Then
                Dim [Rem], CurRem, TurnDbCur, TurnDb, TurnCr, TurnCrCur, RemCur, RemDb As Decimal
                [Rem] = reader.GetDecimal(fRemOrdinal)
                CurRem = reader.GetDecimal(fCurRemOrdinal)
                TurnDb = reader.GetDecimal(fTurnDbOrdinal)
                TurnDbCur = reader.GetDecimal(fTurnDbCurOrdinal)
                TurnCr = reader.GetDecimal(fTurnCrOrdinal)
                TurnCrCur = reader.GetDecimal(fTurnCrCurOrdinal)
                ' The start remainder is rebuilt backwards from the end remainder: debit raises a
                ' balance and credit lowers it. For example, with Rem 150, TurnDb 80 and TurnCr
                ' 30, RemDb = 150 - 80 + 30 = 100.
                RemDb = [Rem] - TurnDb + TurnCr
                RemCur = CurRem - TurnDbCur + TurnCrCur
                Row.TurnOverDbNCC = TurnDb
                Row.TurnOverDbCurr = TurnDbCur
                Row.TurnOverCrNCC = TurnCr
                Row.TurnOverCrCurr = TurnCrCur
                ' AccType decides how the signed remainders are placed: type "1" puts them on the
                ' debit side with sign kept, type "2" puts them negated on the credit side, and
                ' any other type splits each remainder by its sign.
                Select Case Row.AccType
                    Case "1" 'active
                        Row.StartRemDbNCC = RemDb
                        Row.StartRemDbCurr = RemCur
                        Row.EndRemDbNCC = [Rem]
                        Row.EndRemDbCurr = CurRem
                    Case "2" 'passive
                        ' For a passive account a closing Rem of -200 becomes EndRemCrNCC = 200; a
                        ' positive value would appear as a negative credit.
                        Row.StartRemCrNCC = -RemDb
                        Row.StartRemCrCurr = -RemCur
                        Row.EndRemCrNCC = -[Rem]
                        Row.EndRemCrCurr = -CurRem
                    Case Else
                        ' Each of the four remainders is placed independently, so a row can start
                        ' on the debit side and end on the credit side; for example Rem -40 gives
                        ' EndRemCrNCC 40 and leaves EndRemDbNCC at 0.
                        If [Rem] >= 0 Then
                            Row.EndRemDbNCC = [Rem]
                        Else
                            Row.EndRemCrNCC = -[Rem]
                        End If
                        If CurRem >= 0 Then
                            Row.EndRemDbCurr = CurRem
                        Else
                            Row.EndRemCrCurr = -CurRem
                        End If
                        If RemDb >= 0 Then
                            Row.StartRemDbNCC = RemDb
                        Else
                            Row.StartRemCrNCC = -RemDb
                        End If
                        If RemCur >= 0 Then
                            Row.StartRemDbCurr = RemCur
                        Else
                            Row.StartRemCrCurr = -RemCur
                        End If
                End Select
            End If
            AddRow(Row)
        End Sub

        ''' <summary>
        ''' Runs after all reader rows are added and only does work in old-version mode, where it
        ''' filters rows and fills their amounts one at a time.
        ''' </summary>
        Protected Overrides Sub AfterFillRows(ByVal callback As Core.RowProcessedCallback)
            Dim Row As PartnersTurnOverDataProvider.DataRow
            Dim RemainderCurr As Decimal
            Dim RemainderNCC As Decimal
            Dim StartRemCurr As Decimal
            Dim StartRemNCC As Decimal
            Dim TurnDbCur As Decimal
            Dim TurnCrCur As Decimal
            Dim TurnDb As Decimal
            Dim TurnCr As Decimal

            Dim isNull As Boolean = False
            If OldVersion Then
                ' Iterating from the last index down keeps the indices of rows not yet visited
                ' valid when Rows.Remove shrinks the list.
                For i As Integer = Rows.Count - 1 To 0 Step -1
                    Row = Rows(i)
                    With Row
                        isNull = False
                        ' With a selection list, a row is kept only if some entry matches: when
                        ' _remRepCurr is set and the row has a currency code, both trimmed account
                        ' and currency codes must match; otherwise the trimmed account code alone
                        ' decides.
                        If Me._isSelectedRows Then
                            isNull = True
                            For Each content As ListOfSelectedSyntheticAccAndAnalyticAndCurrCode In _selectedRows
                                If Not String.IsNullOrWhiteSpace(.CurrCode) AndAlso _remRepCurr Then
                                    If content.AccCode.Trim = .AccountCode.Trim AndAlso content.CurrCode.Trim = .CurrCode.Trim Then
                                        isNull = False
                                        Exit For
                                    Else
                                        Continue For
                                    End If
                                Else
                                    If (content.AccCode.Trim = .AccountCode.Trim) Then
                                        isNull = False
                                        Exit For
                                    End If
                                End If
                            Next
                        End If

                        If (Not isNull) Then
                            ' Fills eight ByRef outputs (start remainder, debit and credit
                            ' turnover and end remainder, once in currency and once in NCC) for
                            ' this account, partner, period and currency.
                            BOS.CS.GetTurnFullByPartner(.AccountCode, .PartID, DateBegin, DateEnd, .CurrCode, StartRemCurr, TurnDbCur, TurnCrCur, RemainderCurr, StartRemNCC, TurnDb, TurnCr, RemainderNCC)
                            ' Only NCC figures decide a null row; a row with nonzero currency
                            ' amounts but all-zero NCC amounts is still removed when ShowNullRows
                            ' is False.
                            isNull = Me.ShowNullRows = False AndAlso StartRemNCC = 0 AndAlso RemainderNCC = 0 AndAlso TurnDb = 0 AndAlso TurnCr = 0
                            If (Not isNull) Then
                                Dim [Rem] As Decimal
                                Dim CurRem As Decimal

                                ' Here CurRem and [Rem] are reused as the debit and credit outputs
                                ' of SplitRem, which splits a signed remainder by account type;
                                ' the first output goes to the Db property and the second to the
                                ' Cr property.
                                BOS.CS.SplitRem(StartRemCurr, CurRem, [Rem], Row.AccType)
                                .StartRemDbCurr = CurRem
                                .StartRemCrCurr = [Rem]

                                BOS.CS.SplitRem(StartRemNCC, CurRem, [Rem], Row.AccType)
                                .StartRemDbNCC = CurRem
                                .StartRemCrNCC = [Rem]


                                .TurnOverDbCurr = TurnDbCur
                                .TurnOverCrCurr = TurnCrCur
                                .TurnOverDbNCC = TurnDb
                                .TurnOverCrNCC = TurnCr

                                BOS.CS.SplitRem(RemainderCurr, CurRem, [Rem], Row.AccType)
                                .EndRemDbCurr = CurRem
                                .EndRemCrCurr = [Rem]

                                BOS.CS.SplitRem(RemainderNCC, CurRem, [Rem], Row.AccType)
                                .EndRemDbNCC = CurRem
                                .EndRemCrNCC = [Rem]
                            End If
                        End If
                        ' Rows removed here are either outside the selection or null rows; rows
                        ' kept have all twelve amount properties filled.
                        If isNull Then
                            Rows.Remove(Row)
                        End If
                    End With
                Next
            End If

        End Sub

        ''' <summary>
        ''' One report line: partner identity, account, currency and account type, start and end
        ''' remainders split into debit and credit, turnovers, each in currency and NCC, plus the
        ''' cached partner and the source database name.
        ''' </summary>
        Public Class DataRow
            Inherits Core.ExtendableRow

            Public Sub New(schema As MetaData.ExtendableRowSchema)
                MyBase.New(schema)
            End Sub

            Private _PartID As Int32
            Public Property PartID() As Int32
                Get
                    Return Me._PartID
                End Get
                Set(ByVal value As Int32)
                    Me._PartID = value
                End Set
            End Property
            Private _PartCode As String = String.Empty
            Public Property PartCode() As String
                Get
                    Return Me._PartCode
                End Get
                Set(ByVal value As String)
                    Me._PartCode = value
                End Set
            End Property
            Private _PartCaption As String = String.Empty
            Public Property PartCaption() As String
                Get
                    Return Me._PartCaption
                End Get
                Set(ByVal value As String)
                    Me._PartCaption = value
                End Set
            End Property
            Private _AccountCode As String = String.Empty
            Public Property AccountCode() As String
                Get
                    Return Me._AccountCode
                End Get
                Set(ByVal value As String)
                    Me._AccountCode = value
                End Set
            End Property
            Private _CurrCode As String = String.Empty
            Public Property CurrCode() As String
                Get
                    Return Me._CurrCode
                End Get
                Set(ByVal value As String)
                    Me._CurrCode = value
                End Set
            End Property
            ''' <summary>
            ''' The Analytic code and caption properties are not assigned by this provider and keep
            ''' their empty default.
            ''' </summary>
            Private _Analytic1Code As String = String.Empty
            Public Property Analytic1Code() As String
                Get
                    Return Me._Analytic1Code
                End Get
                Set(ByVal value As String)
                    Me._Analytic1Code = value
                End Set
            End Property
            Private _Analytic1Caption As String = String.Empty
            Public Property Analytic1Caption() As String
                Get
                    Return Me._Analytic1Caption
                End Get
                Set(ByVal value As String)
                    Me._Analytic1Caption = value
                End Set
            End Property
            Private _Analytic2Code As String = String.Empty
            Public Property Analytic2Code() As String
                Get
                    Return Me._Analytic2Code
                End Get
                Set(ByVal value As String)
                    Me._Analytic2Code = value
                End Set
            End Property
            Private _Analytic2Caption As String = String.Empty
            Public Property Analytic2Caption() As String
                Get
                    Return Me._Analytic2Caption
                End Get
                Set(ByVal value As String)
                    Me._Analytic2Caption = value
                End Set
            End Property
            ''' <summary>
            ''' Start and end remainders come in debit/credit pairs; depending on account type and
            ''' sign, the branches above fill one side of a pair or keep a signed value on one side.
            ''' </summary>
            Private _StartRemDbCurr As Decimal
            Public Property StartRemDbCurr() As Decimal
                Get
                    Return Me._StartRemDbCurr
                End Get
                Set(ByVal value As Decimal)
                    Me._StartRemDbCurr = value
                End Set
            End Property
            Private _StartRemCrCurr As Decimal
            Public Property StartRemCrCurr() As Decimal
                Get
                    Return Me._StartRemCrCurr
                End Get
                Set(ByVal value As Decimal)
                    Me._StartRemCrCurr = value
                End Set
            End Property
            Private _StartRemDbNCC As Decimal
            Public Property StartRemDbNCC() As Decimal
                Get
                    Return Me._StartRemDbNCC
                End Get
                Set(ByVal value As Decimal)
                    Me._StartRemDbNCC = value
                End Set
            End Property
            Private _StartRemCrNCC As Decimal
            Public Property StartRemCrNCC() As Decimal
                Get
                    Return Me._StartRemCrNCC
                End Get
                Set(ByVal value As Decimal)
                    Me._StartRemCrNCC = value
                End Set
            End Property
            Private _TurnOverDbCurr As Decimal
            Public Property TurnOverDbCurr() As Decimal
                Get
                    Return Me._TurnOverDbCurr
                End Get
                Set(ByVal value As Decimal)
                    Me._TurnOverDbCurr = value
                End Set
            End Property
            Private _TurnOverCrCurr As Decimal
            Public Property TurnOverCrCurr() As Decimal
                Get
                    Return Me._TurnOverCrCurr
                End Get
                Set(ByVal value As Decimal)
                    Me._TurnOverCrCurr = value
                End Set
            End Property
            Private _TurnOverDbNCC As Decimal
            Public Property TurnOverDbNCC() As Decimal
                Get
                    Return Me._TurnOverDbNCC
                End Get
                Set(ByVal value As Decimal)
                    Me._TurnOverDbNCC = value
                End Set
            End Property
            Private _TurnOverCrNCC As Decimal
            Public Property TurnOverCrNCC() As Decimal
                Get
                    Return Me._TurnOverCrNCC
                End Get
                Set(ByVal value As Decimal)
                    Me._TurnOverCrNCC = value
                End Set
            End Property
            Private _EndRemDbCurr As Decimal
            Public Property EndRemDbCurr() As Decimal
                Get
                    Return Me._EndRemDbCurr
                End Get
                Set(ByVal value As Decimal)
                    Me._EndRemDbCurr = value
                End Set
            End Property
            Private _EndRemCrCurr As Decimal
            Public Property EndRemCrCurr() As Decimal
                Get
                    Return Me._EndRemCrCurr
                End Get
                Set(ByVal value As Decimal)
                    Me._EndRemCrCurr = value
                End Set
            End Property
            Private _EndRemDbNCC As Decimal
            Public Property EndRemDbNCC() As Decimal
                Get
                    Return Me._EndRemDbNCC
                End Get
                Set(ByVal value As Decimal)
                    Me._EndRemDbNCC = value
                End Set
            End Property
            Private _EndRemCrNCC As Decimal
            Public Property EndRemCrNCC() As Decimal
                Get
                    Return Me._EndRemCrNCC
                End Get
                Set(ByVal value As Decimal)
                    Me._EndRemCrNCC = value
                End Set
            End Property
            Private _OffBalance As Boolean
            Public Property OffBalance() As Boolean
                Get
                    Return Me._OffBalance
                End Get
                Set(ByVal value As Boolean)
                    Me._OffBalance = value
                End Set
            End Property
            ''' <summary>
            ''' Holds the account type string read from the query; "1" and "2" get fixed-side
            ''' placement, any other value is placed by sign.
            ''' </summary>
            Private _AccType As String = String.Empty
            Public Property AccType() As String
                Get
                    Return Me._AccType
                End Get
                Set(ByVal value As String)
                    Me._AccType = value
                End Set
            End Property
            ''' <summary>
            ''' Copied from the cached partner so the XML columns added to the schema against "Body"
            ''' can be read from this row.
            ''' </summary>
            Private _Body As String = String.Empty
            Public Property Body() As String
                Get
                    Return Me._Body
                End Get
                Set(ByVal value As String)
                    Me._Body = value
                End Set
            End Property
            ''' <summary>
            ''' The cached partner row, used by ReferenceValue and as the source of Body.
            ''' </summary>
            Private _Partner As Directories.PartnersCacheRow
            Public Property Partner() As Directories.PartnersCacheRow
                Get
                    Return Me._Partner
                End Get
                Set(ByVal value As Directories.PartnersCacheRow)
                    Me._Partner = value
                End Set
            End Property
            Private _DatabaseName As String = String.Empty
            Public Property DatabaseName() As String
                Get
                    Return Me._DatabaseName
                End Get
                Set(ByVal value As String)
                    Me._DatabaseName = value
                End Set
            End Property

            ''' <summary>
            ''' Resolves references through the cached partner, ignoring Name; returns Nothing when
            ''' no partner is attached.
            ''' </summary>
            Public Overrides Function ReferenceValue(ByVal Name As String, ByVal Source As String) As Object
                Return Me.Partner?.GetReferenceValue(Source)
            End Function
        End Class

    End Class

    ''' <summary>
    ''' Runs PartnersTurnOverDataProvider once per database in a supplied list and returns all rows
    ''' together, each tagged with its database name.
    ''' </summary>
    Public Class PartnersTurnOverByDatabasesDataProvider

        Inherits PartnersTurnOverDataProvider
        ''' <summary>
        ''' Own copies of the constructor arguments, needed because the base class keeps its copies
        ''' private; FillData passes them to each child provider.
        ''' </summary>
        Private _remRepCurr As Boolean
        Private _selectedRows As List(Of ListOfSelectedSyntheticAccAndAnalyticAndCurrCode)
        ''' <summary>
        ''' Must be supplied before execution, since FillData enumerates it directly.
        ''' </summary>
        Private _databasesList As List(Of QuataVik.Core.Directories.DatabasesRow) = Nothing

        Public Sub New(bos As BusinessObjectsServer, Optional remRepCurr As Boolean = False, Optional selectedRows As List(Of ListOfSelectedSyntheticAccAndAnalyticAndCurrCode) = Nothing, Optional listOfDatabases As List(Of QuataVik.Core.Directories.DatabasesRow) = Nothing)

            MyBase.New(bos, remRepCurr, selectedRows)

            _remRepCurr = remRepCurr
            _selectedRows = selectedRows
            _databasesList = listOfDatabases
        End Sub
        ''' <summary>
        ''' Reports False because the rows come from FillData across several databases rather than
        ''' from this provider's own command.
        ''' </summary>
        Public Overrides ReadOnly Property IsSSQLBased As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' For each database a fresh server object is opened on its server and pointed at the
        ''' database name, then a child provider copies every report parameter from this one and
        ''' runs. Its rows are appended in list order. The Finally block logs out even when the
        ''' child fails, but the exception still propagates, so later databases are skipped.
        ''' </summary>
        Protected Overrides Sub FillData(callback As Core.RowProcessedCallback, ByRef ts() As Byte)
            Dim bos As BusinessObjectsServer
            For Each dbRow As Core.Directories.DatabasesRow In _databasesList
                bos = New BusinessObjectsServer(dbRow.ServerName)
                Try
                    bos.ConnectionManager.DbName = dbRow.Name
                    ' The child is built on the per-database server, so its partner cache, command
                    ' and DatabaseName come from that database.
                    Dim rows As List(Of PartnersTurnOverDataProvider.DataRow) = New PartnersTurnOverDataProvider(bos, _remRepCurr, _selectedRows) With {
                        .DateBegin = Me.DateBegin,
                        .DateEnd = Me.DateEnd,
                        .PartnerGroup = Me.PartnerGroup,
                        .PartnerCode = Me.PartnerCode,
                        .AccountCode = Me.AccountCode,
                        .CurrCode = Me.CurrCode,
                        .ReportCurrTypes = Me.ReportCurrTypes,
                        .SyntAccBalanceTypes = Me.SyntAccBalanceTypes,
                        .ShowNullRows = Me.ShowNullRows,
                        .OldVersion = Me.OldVersion
                            }.Execute(Nothing)

                    rows.ForEach(Sub(row) Me.AddRow(row))

                Finally
                    bos.Logout()
                End Try
            Next


        End Sub

        ''' <summary>
        ''' Left empty so the base old-version pass, which would call GetTurnFullByPartner through
        ''' this provider's own server, does not run over rows merged from other databases.
        ''' </summary>
        Protected Overrides Sub AfterFillRows(callback As Core.RowProcessedCallback)

        End Sub

    End Class

    ''' <summary>
    ''' Same per-database merging as the turnover variant, built on PartnersRemainsDataProvider with
    ''' a single report date and ShowExpByDate.
    ''' </summary>
    Public Class PartnersRemainsByDatabasesDataProvider
        Inherits PartnersRemainsDataProvider

        ''' <summary>
        ''' Own copies of the constructor arguments for the child providers; the list of databases
        ''' must be set before FillData runs.
        ''' </summary>
        Private ReadOnly _remRepCurr As Boolean
        Private ReadOnly _selectedRows As List(Of ListOfSelectedSyntheticAccAndAnalyticAndCurrCode)
        Private ReadOnly _databasesList As List(Of QuataVik.Core.Directories.DatabasesRow) = Nothing

        Public Sub New(bos As BusinessObjectsServer, Optional remRepCurr As Boolean = False, Optional selectedRows As List(Of ListOfSelectedSyntheticAccAndAnalyticAndCurrCode) = Nothing, Optional listOfDatabases As List(Of QuataVik.Core.Directories.DatabasesRow) = Nothing)

            MyBase.New(bos, remRepCurr, selectedRows)

            _remRepCurr = remRepCurr
            _selectedRows = selectedRows
            _databasesList = listOfDatabases
        End Sub
        ''' <summary>
        ''' Reports False because the rows are gathered by FillData from each listed database.
        ''' </summary>
        Public Overrides ReadOnly Property IsSSQLBased As Boolean
            Get
                Return False
            End Get
        End Property


        ''' <summary>
        ''' Opens a server per listed database, runs a child remains provider with all parameters
        ''' copied, appends its rows in list order and logs out in Finally, even when the child
        ''' throws.
        ''' </summary>
        Protected Overrides Sub FillData(callback As Core.RowProcessedCallback, ByRef ts() As Byte)
            Dim bos As BusinessObjectsServer
            For Each dbRow As Core.Directories.DatabasesRow In _databasesList
                bos = New BusinessObjectsServer(dbRow.ServerName)
                Try
                    bos.ConnectionManager.DbName = dbRow.Name
                    ' OldVersion and ShowExpByDate are passed through to each child.
                    Dim rows As List(Of PartnersRemainsDataProvider.DataRow) = New PartnersRemainsDataProvider(bos, _remRepCurr, _selectedRows) With {
                    .Date = Me.Date,
                    .AccountCode = Me.AccountCode,
                    .CurrCode = Me.CurrCode,
                    .PartnerGroup = Me.PartnerGroup,
                    .PartnerCode = Me.PartnerCode,
                    .ReportCurrTypes = Me.ReportCurrTypes,
                    .SyntAccBalanceTypes = Me.SyntAccBalanceTypes,
                    .ShowNullRows = Me.ShowNullRows,
                    .ShowExpByDate = Me.ShowExpByDate,
                    .OldVersion = Me.OldVersion
                           }.Execute(Nothing)

                    rows.ForEach(Sub(row) Me.AddRow(row))

                Finally
                    bos.Logout()
                End Try
            Next


        End Sub

        ''' <summary>
        ''' Empty so no post-processing from the base class runs over the merged rows gathered from
        ''' several databases.
        ''' </summary>
        Protected Overrides Sub AfterFillRows(callback As Core.RowProcessedCallback)

        End Sub

    End Class
End Namespace
