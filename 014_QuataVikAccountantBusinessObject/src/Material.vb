' Loads one material row and its unit data from SQL Server, checks and saves it through stored
' procedures, exports it, and guards its deletion. The constructors set defaults and then call
' InnerLoad, which fills the properties, the TS row version and StoredInDb. Store relies on
' StoredInDb to choose between the edit and add procedures, then writes prices and the image and
' keeps TS current. Delete runs ValidateDelete inside a BOS transaction before removing dependent
' rows. TS is the shared row version that Store, Delete, EditOnlyMTCode and EditB2BData send so
' the database can refuse a row that changed since it was loaded.
Imports System.Data.SqlClient
Imports QuataVik.Core

Public Class Material
    Inherits AccountantPersistableObject

    Public Property MTID As Integer
    Public Property MTCode As String
    Public Property Caption As String
    Public Property Unit As String
    ''' <summary>
    ''' Filled from the QNTUNIT join in InnerLoad and never sent back by Store. The same holds for
    ''' UnitBrief, UnitFraction and UnitID.
    ''' </summary>
    Public Property UnitCaption As String
    Public Property UnitBrief As String
    Public Property UnitFraction As Boolean
    ''' <summary>
    ''' Stays at -1 until a load reads QNTUNIT.fUNITID.
    ''' </summary>
    Public Property UnitID As Int16
    Public Property Group As String
    Public Property CPACode As String
    ''' <summary>
    ''' When not blank, Store requires an existing account in the accounts cache whose Leaf flag is
    ''' set. When UpdateSyntAccInMTHI is set, an edit also copies it into MTHI.
    ''' </summary>
    Public Property SyntAcc As String
    <SuppressIllegalCharsRemovalExceptNewLine>
    Public Property Description As String
    Public Property BarCode As String
    Public Property ExternalCode As String
    Public Property VAT As Boolean
    ''' <summary>
    ''' Sent as a one-character parameter. Store requires a code that exists in the expense-methods
    ''' list. On a stored material, a change to or from "5" is allowed only when
    ''' CheckOperationsWithMT finds no operations.
    ''' </summary>
    Public Property ExpenseMethod As String
    Public Property FullCaption As String
    ''' <summary>
    ''' Price, RetailPrice, CurrCode and CurrPrice are not read from MATERIALS. They are filled from
    ''' price-list rows only when prices are requested, and Store writes them through StorePrices.
    ''' </summary>
    Public Property Price As Decimal
    Public Property RetailPrice As Decimal
    Public Property CurrCode As String
    Public Property CurrPrice As Decimal
    Public Property MinQTY As Decimal
    Public Property MaxQTY As Decimal
    ''' <summary>
    ''' Defaults to 1 and must be greater than zero to pass Store. It is sent as SmallMoney.
    ''' </summary>
    Public Property Coeff As Decimal
    Public Property EcoFeeRate As Decimal

    ''' <summary>
    ''' Read only on the edit path of Store. When set, rows in MTHI for this material whose account
    ''' is blank receive SyntAcc.
    ''' </summary>
    Public Property UpdateSyntAccInMTHI As Boolean
    ''' <summary>
    ''' Not part of the main SELECT. It is fetched separately after a successful load and written by
    ''' StoreMTImage after every Store, where Nothing clears the column.
    ''' </summary>
    Public Property Img() As Byte()
    ''' <summary>
    ''' Read from fEXPORTEDB2B. Store sends False only when adding a row, and later changes go
    ''' through EditB2BData.
    ''' </summary>
    Public Property ExportedToB2B As Boolean
    ''' <summary>
    ''' This account and the two that follow are optional, but when set each must exist and be a
    ''' leaf account, checked the same way as SyntAcc.
    ''' </summary>
    Public Property MTSaleIncomeAcc As String
    Public Property MTRetailSaleIncomeAcc As String
    Public Property MTSaleExpenseAcc As String

    ''' <summary>
    ''' Creates an unloaded material. String properties start empty rather than Nothing, so Store's
    ''' Trim and IsNullOrWhiteSpace calls work on a fresh object. StoredInDb is not set here, so
    ''' Store treats the object as new unless a load ran.
    ''' </summary>
    Public Sub New(BOS As BusinessObjectsServer)
        MyBase.New(BOS)
        MTCode = ""
        Caption = ""
        Unit = ""
        UnitCaption = ""
        UnitBrief = ""
        UnitFraction = False
        UnitID = -1
        Group = ""
        CPACode = ""
        SyntAcc = ""
        Description = ""
        BarCode = ""
        ExternalCode = ""
        ExpenseMethod = ""
        FullCaption = ""
        CurrCode = ""
        MinQTY = 0
        MaxQTY = 0
        Coeff = 1
        EcoFeeRate = 0
        UpdateSyntAccInMTHI = False
        ExportedToB2B = False
        MTSaleIncomeAcc = String.Empty
        MTRetailSaleIncomeAcc = String.Empty
        MTSaleExpenseAcc = String.Empty
        ' VAT is on by default for a new material.
        VAT = True

        ' Extension metadata is looked up under the name Product. Later code checks HasExtension
        ' before reading, validating or serialising extension data.
        ExtensionDefinition = BOS.MetaDataInfo.GetDocumentExtensionDefinition("Product")

    End Sub

    ''' <summary>
    ''' Loads by database ID, optionally with prices. The constructor cannot return InnerLoad's
    ''' result, so with bWithRaiseError False a missing row leaves the constructor defaults in
    ''' place, including MTID 0.
    ''' </summary>
    Public Sub New(BOS As BusinessObjectsServer, MTID As Integer, Optional bLoadPrices As Boolean = False, Optional bWithRaiseError As Boolean = True)
        Me.New(BOS)
        InnerLoad(LoadingMode.ByMaterialID, "", MTID, bWithRaiseError, bLoadPrices)
    End Sub

    ''' <summary>
    ''' Loads by material code, optionally with prices. A missing code behaves as in the ID
    ''' constructor: it either throws or leaves the defaults.
    ''' </summary>
    Public Sub New(BOS As BusinessObjectsServer, MaterialCode As String, Optional bLoadPrices As Boolean = False, Optional bWithRaiseError As Boolean = True)
        Me.New(BOS)
        InnerLoad(LoadingMode.ByMaterialCode, MaterialCode, -1, bWithRaiseError, bLoadPrices)
    End Sub

    ''' <summary>
    ''' Reloads this instance by bar code and never loads prices. With bWithRaiseError False it
    ''' returns False when nothing matches and leaves the current property values untouched.
    ''' </summary>
    Public Function LoadByBarCode(BarCode As String, Optional bWithRaiseError As Boolean = True) As Boolean
        Return InnerLoad(LoadingMode.ByBarCode, BarCode, -1, bWithRaiseError)
    End Function

    ''' <summary>
    ''' Selects both the WHERE condition InnerLoad appends and the error message it raises when no
    ''' row is found.
    ''' </summary>
    Private Enum LoadingMode As Int16
        ByMaterialID = 1
        ByMaterialCode = 2
        ByBarCode = 3
    End Enum

    ''' <summary>
    ''' Builds one SELECT, appends a single typed-parameter condition for the mode, and copies the
    ''' first returned row into the properties. intMTID is used only for ByMaterialID and
    ''' MaterialOrBarCode only for the other two modes. It returns True when a row was read and
    ''' False only when no row matched and errors are suppressed.
    ''' </summary>
    Private Function InnerLoad(mLoadingMode As LoadingMode, MaterialOrBarCode As String, intMTID As Integer, Optional bWithRaiseError As Boolean = True, Optional bLoadPrices As Boolean = False) As Boolean
        ' Starts as True and is cleared only in the not-found branch when errors are suppressed.
        ' It then gates price loading, image loading and StoredInDb.
        Dim bLoaded As Boolean = True
        Using cMT As New SqlClient.SqlCommand
            With cMT
                .Connection = BOS.Connection()
                .CommandTimeout = BOS.ReportQueryTimeout
                ' Because of the INNER JOIN with QNTUNIT, a material whose fUNIT has no matching
                ' unit code returns no row and is reported as not existing.
                .CommandText = " SELECT fMTID, MATERIALS.fMTCODE, MATERIALS.fCAPTION , fUNIT, QNTUNIT.fBRIEF AS fUNITBRIEF, QNTUNIT.fUNITID " &
                    ", QNTUNIT.fCAPTION AS fUNITCAPTION, QNTUNIT.fFRACTION AS fUNITFRACTION " &
                    ", fGROUP, fCPACODE, fACC, fEXPORTEDB2B, fDESCR, fBARCODE" &
                    ", fEXTERNALCODE , fVAT, fMINQTY, fMAXQTY, fEXPMETHOD, fFULLCAPTION" &
                    ", MATERIALS.fTS , MATERIALS.fCOEFF, MATERIALS.fECOFEERATE, MATERIALS.fBODY " &
                    ", fINCOMEACC, fEXPENSEACC, fRETAILINCOMEACC " &
                    " FROM MATERIALS    INNER JOIN QNTUNIT ON MATERIALS.fUNIT = QNTUNIT.fCODE " &
                    " WHERE "

                Select Case mLoadingMode
                    Case LoadingMode.ByMaterialID
                        .CommandText &= " fMTID = @MTID "
                        .Parameters.Add("@MTID", SqlDbType.Int).Value = intMTID
                    Case LoadingMode.ByMaterialCode
                        .CommandText &= " MATERIALS.fMTCODE = @MTCode "
                        .Parameters.Add("@MTCode", SqlDbType.NVarChar, 20).Value = MaterialOrBarCode
                    Case LoadingMode.ByBarCode
                        .CommandText &= " MATERIALS.fBARCODE = @BarCode "
                        .Parameters.Add("@BarCode", SqlDbType.NVarChar, 20).Value = MaterialOrBarCode
                End Select
                ' Only the first row is read. If several rows match a bar code, the server's order
                ' decides which one loads.
                Using r As SqlDataReader = cMT.ExecuteReader()
                    With r
                        If .Read() Then
                            ' The typed Get methods throw on DBNull, so every column read this way
                            ' must hold a value. fBODY is the only column tested for NULL.
                            MTID = .GetInt32(.GetOrdinal("fMTID"))
                            MTCode = .GetString(.GetOrdinal("fMTCODE"))
                            Caption = .GetString(.GetOrdinal("fCAPTION"))
                            Unit = .GetString(.GetOrdinal("fUNIT"))
                            UnitID = .GetInt16(.GetOrdinal("fUNITID"))
                            UnitCaption = .GetString(.GetOrdinal("fUNITCAPTION"))
                            UnitBrief = .GetString(.GetOrdinal("fUNITBRIEF"))
                            UnitFraction = .GetBoolean(.GetOrdinal("fUNITFRACTION"))
                            Group = .GetString(.GetOrdinal("fGROUP"))
                            CPACode = .GetString(.GetOrdinal("fCPACODE"))
                            SyntAcc = .GetString(.GetOrdinal("fACC"))
                            Description = .GetString(.GetOrdinal("fDESCR"))
                            BarCode = .GetString(.GetOrdinal("fBARCODE"))
                            ExternalCode = .GetString(.GetOrdinal("fEXTERNALCODE"))
                            VAT = .GetBoolean(.GetOrdinal("fVAT"))
                            MinQTY = .GetDecimal(.GetOrdinal("fMINQTY"))
                            MaxQTY = .GetDecimal(.GetOrdinal("fMAXQTY"))
                            ExpenseMethod = .GetString(.GetOrdinal("fEXPMETHOD"))
                            FullCaption = .GetString(.GetOrdinal("fFULLCAPTION"))
                            Coeff = .GetDecimal(.GetOrdinal("fCOEFF"))
                            EcoFeeRate = .GetDecimal(.GetOrdinal("fECOFEERATE"))
                            ExportedToB2B = .GetBoolean(.GetOrdinal("fEXPORTEDB2B"))
                            MTSaleIncomeAcc = .GetString(.GetOrdinal("fINCOMEACC"))
                            MTRetailSaleIncomeAcc = .GetString(.GetOrdinal("fRETAILINCOMEACC"))
                            MTSaleExpenseAcc = .GetString(.GetOrdinal("fEXPENSEACC"))
                            ' Extension XML is parsed only when an extension definition exists and
                            ' the column holds data. Otherwise the extension keeps its initial
                            ' state.
                            If HasExtension AndAlso Not .IsDBNull(.GetOrdinal("fBODY")) Then
                                Extension.LoadFromXML(.GetString(.GetOrdinal("fBODY")))
                            End If
                            ' Copies the 8-byte row version into the existing TS buffer, so TS
                            ' must already be an array of at least 8 bytes. That value is what the
                            ' edit, delete and code-change procedures later compare.
                            .GetBytes(.GetOrdinal("fTS"), 0, TS, 0, 8)
                        Else
                            ' Each mode raises its own message and inserts the ID, code or bar
                            ' code that was searched for.
                            If bWithRaiseError Then
                                Select Case mLoadingMode
                                    Case LoadingMode.ByMaterialID
                                        Throw New ASException(String.Format(Resources.Resources.MaterialIDNotExist, CStr(intMTID)))
                                    Case LoadingMode.ByMaterialCode
                                        Throw New ASException(String.Format(Resources.Resources.MaterialNotExist, MaterialOrBarCode))
                                    Case LoadingMode.ByBarCode
                                        Throw New ASException(String.Format(Resources.Resources.BarCodeNotExist, MaterialOrBarCode))
                                End Select
                            Else
                                bLoaded = False
                            End If
                        End If
                    End With
                End Using
                ' Prices are read only when requested and the row was found. If
                ' IsAloneOrAbsentPricesByDate returns False, the price properties keep their
                ' current values.
                If bLoadPrices Then
                    If bLoaded Then
                        Dim pricesList As New List(Of QuataVik.Accountant.BusinessObjects.Directories.PriceListsRow)
                        If BOS.CS.IsAloneOrAbsentPricesByDate(False, MTID, pricesList) Then
                            ' Row type "1" fills Price, "2" fills RetailPrice, and "3" fills
                            ' CurrPrice and CurrCode. Other types are ignored, and a later row of
                            ' the same type overwrites an earlier one.
                            For Each p In pricesList
                                If p.Type = "2" Then
                                    RetailPrice = p.Price
                                ElseIf p.Type = "1" Then
                                    Price = p.Price
                                ElseIf p.Type = "3" Then
                                    CurrPrice = p.Price   'Valutay
                                    CurrCode = p.CurrCode   'Valutay
                                End If
                            Next
                        End If
                    End If
                End If
            End With
        End Using
        ' The image comes from a separate call. Setting StoredInDb makes a later Store take the
        ' edit path and skip the new-code uniqueness check.
        If bLoaded Then
            Img = BOS.CS.LoadMTImage(MTID)
            StoredInDb = True
        End If
        Return bLoaded
    End Function

    ''' <summary>
    ''' Validates in a fixed order and throws an ASException at the first failure, whose second
    ''' argument tags the field involved, so nothing is written for invalid data. Only after all
    ''' checks and the extension validation pass does it write the row, prices, image and log.
    ''' </summary>
    Public Overrides Sub Store(sr As StoreRequest)
        ' Runs before any check, so validation and the saved values both see the cleaned strings.
        RemoveIllegalChars()
        ' The trimmed code is the one checked for uniqueness and, for a new row, the one saved.
        MTCode = MTCode.Trim
        ' Only new objects are checked here. The add procedure also reports a duplicate through
        ' @Status = 2, which covers a code inserted by someone else after this check.
        If Not StoredInDb Then
            If BOS.CS.MaterialExists(MTCode) Then
                Throw New ASException(String.Format(Core.Resources.RowWithCodeAlreadyExists, MTCode, Resources.Resources.MaterialValue), "Code")
            End If
        End If

        If String.IsNullOrWhiteSpace(Caption) Then
            Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, Core.Resources.Name), "Caption")
        End If

        If String.IsNullOrWhiteSpace(Unit) Then
            Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, Resources.Resources.QntUnit), "Unit")
        Else
            ' A non-blank unit must also exist in the quantity-units cache.
            If BOS.Cache.QntUnits.GetQntUnitByCode(Unit, True) Is Nothing Then
                Throw New ASException(String.Format(Resources.Resources.ValueDoesNotExistInTheListWithName,
                                                    Resources.Resources.QntUnit, Unit, Core.Resources.MeasureUnits), "Unit")
            End If
        End If

        ' The coefficient must be strictly positive, so 0 is rejected. MinQTY may be 0 but not
        ' negative, and MaxQTY is not checked.
        If Coeff <= 0 Then
            Throw New ASException(String.Format(Core.Resources.FieldValueGraterZero, Core.Resources.OverHeadExpCoeff), "Coeff")
        End If

        If MinQTY < 0 Then
            Throw New ASException(String.Format(Core.Resources.FieldValueNegative, Core.Resources.MinQty), "MinQty")
        End If

        If String.IsNullOrWhiteSpace(ExpenseMethod) Then
            Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, Core.Resources.MTExpenseMethod), "ExpenseMethod")
        End If
        ' Runs the expense-methods provider and keeps rows whose fCode equals ExpenseMethod
        ' exactly. A count of zero means the code is unknown, for example "9" when no such row
        ' exists.
        Dim results = BOS.Data.GetMTExpenseMethodsDataProviderInnerDir.Execute(Nothing).Where(Function(row) row.fCode = ExpenseMethod)
        If results.Select(Function(row) row.fCaption).Count = 0 Then
            Throw New ASException(String.Format(Resources.Resources.ValueDoesNotExistInTheListWithName,
                                                Core.Resources.MTExpenseMethod, ExpenseMethod, Core.Resources.MTExpMethods), "ExpenseMethod")
        End If

        ' For a stored material, the new method is compared with the cached one. With cached "1"
        ' and new "5", or cached "5" and new "1", CheckOperationsWithMT runs and any error is
        ' re-raised with the ExpenseMethod tag. With cached "1" and new "2", no check runs.
        If StoredInDb Then
            Dim cacheExposeMt As String = BOS.Cache.Materials.GetMaterialByID(MTID, True).ExpenseMethod.Trim
            If ExpenseMethod.Trim <> cacheExposeMt Then
                If cacheExposeMt = "5" OrElse ExpenseMethod.Trim = "5" Then
                    Try
                        CheckOperationsWithMT()
                    Catch ex As ASException
                        Throw New ASException(ex.Message, "ExpenseMethod")
                    End Try


                End If
            End If
        End If

        ' Group and CPA code are optional. They are validated against their caches only when not
        ' blank.
        If Not String.IsNullOrWhiteSpace(Group) Then
            If BOS.Cache.MTGroup.GetMTGroupByCode(Group, True) Is Nothing Then
                Throw New ASException(String.Format(Resources.Resources.ValueDoesNotExistInTheListWithName,
                                                    Core.Resources.Group, Group, Resources.Resources.MaterGrps), "Group")
            End If
        End If
        If Not String.IsNullOrWhiteSpace(CPACode) Then
            If BOS.Cache.CPACodes.GetCPAByCode(CPACode) Is Nothing Then
                Throw New ASException(String.Format(Resources.Resources.ValueDoesNotExistInTheListWithName,
                                                    Core.Resources.ADGGAAClassification, CPACode, Core.Resources.CPAClassifications), "CPACode")
            End If
        End If

        ' The account must exist in the accounts cache and be a leaf. A missing account and a
        ' non-leaf account produce different messages, both naming the material code and the
        ' account.
        If Not String.IsNullOrWhiteSpace(SyntAcc) Then
            Dim cacheAcc = BOS.Cache.Accounts.GetAccountByCode(SyntAcc, True)
            If cacheAcc Is Nothing Then
                Throw New ASException(String.Format(Resources.Resources.MaterialAccNotExist, MTCode.Trim, SyntAcc.Trim), "SyntAcc")
            ElseIf Not cacheAcc.Leaf Then
                Throw New ASException(String.Format(Resources.Resources.IncorrectAccInMaterial, MTCode.Trim, SyntAcc.Trim), "SyntAcc")
            End If
        End If


        If Not String.IsNullOrWhiteSpace(MTSaleIncomeAcc) Then
            Dim mTSaleIncomeAccCache = BOS.Cache.Accounts.GetAccountByCode(MTSaleIncomeAcc, True)
            If mTSaleIncomeAccCache Is Nothing Then
                Throw New ASException(String.Format(Resources.Resources.MaterialAccNotExist, MTCode.Trim, MTSaleIncomeAcc.Trim), "MTSaleIncomeAcc")
            ElseIf Not mTSaleIncomeAccCache.Leaf Then
                Throw New ASException(String.Format(Resources.Resources.IncorrectAccInMaterial, MTCode.Trim, MTSaleIncomeAcc.Trim), "MTSaleIncomeAcc")
            End If
        End If

        If Not String.IsNullOrWhiteSpace(MTSaleExpenseAcc) Then
            Dim mTSaleExpenseAccCache = BOS.Cache.Accounts.GetAccountByCode(MTSaleExpenseAcc, True)
            If mTSaleExpenseAccCache Is Nothing Then
                Throw New ASException(String.Format(Resources.Resources.MaterialAccNotExist, MTCode.Trim, MTSaleExpenseAcc.Trim), "MTSaleExpenseAcc")
            ElseIf Not mTSaleExpenseAccCache.Leaf Then
                Throw New ASException(String.Format(Resources.Resources.IncorrectAccInMaterial, MTCode.Trim, MTSaleExpenseAcc.Trim), "MTSaleExpenseAcc")
            End If
        End If



        If Not String.IsNullOrWhiteSpace(MTRetailSaleIncomeAcc) Then
            Dim cacheAcc = BOS.Cache.Accounts.GetAccountByCode(MTRetailSaleIncomeAcc, True)
            If cacheAcc Is Nothing Then
                Throw New ASException(String.Format(Resources.Resources.MaterialAccNotExist, MTCode.Trim, MTRetailSaleIncomeAcc.Trim), "MTRetailSaleIncomeAcc")
            ElseIf Not cacheAcc.Leaf Then
                Throw New ASException(String.Format(Resources.Resources.IncorrectAccInMaterial, MTCode.Trim, MTRetailSaleIncomeAcc.Trim), "MTRetailSaleIncomeAcc")
            End If
        End If

        If Not String.IsNullOrWhiteSpace(CurrCode) Then
            If BOS.Cache.Currencies.GetCurrencyByCode(CurrCode, True) Is Nothing Then
                Throw New ASException(String.Format(Resources.Resources.ValueDoesNotExistInTheListWithName,
                                                    Core.Resources.Currency, CurrCode, Core.Resources.Currencies), "CurrCode")
            End If
        End If

        ' All three prices must be non-negative. Each message receives the offending value.
        If Price < 0 Then
            Throw New ASException(String.Format(Core.Resources.FieldValueNegative, Resources.Resources.WholeSalePriceWithNCC, Price), "Price")
        End If

        If RetailPrice < 0 Then
            Throw New ASException(String.Format(Core.Resources.FieldValueNegative, Resources.Resources.RetailSalePriceWithNCC, RetailPrice), "RetailPrice")
        End If

        If CurrPrice < 0 Then
            Throw New ASException(String.Format(Core.Resources.FieldValueNegative, Resources.Resources.WholeSalePriceWithCurrency, CurrPrice), "CurrPrice")
        End If

        ' A positive currency price needs a currency code. CurrPrice 10 with a blank CurrCode
        ' fails, while CurrPrice 0 with a blank code passes.
        If CurrPrice > 0 AndAlso String.IsNullOrWhiteSpace(CurrCode) Then
            Throw New ASException(Resources.Resources.CurrencyNotSpecified, "CurrCode")
        End If


        ' Called with MTID and the BarCode field tag. Its return value is not used.
        BOS.CS.BarCodeExists(BarCode, MTID, True, "BarCode")

        ' Extension validation runs after every built-in check and receives this object, BOS and
        ' the store request.
        If HasExtension Then
            Extension.ValidateAndCalculate(Me, BOS, sr)
        End If

        ' Stays Nothing when there is no extension, so @BODY is sent as NULL.
        Dim body As String = Nothing

        Dim newTS As Byte()
        Using cMT As New SqlClient.SqlCommand
            With cMT
                .Connection = BOS.Connection()
                .CommandType = CommandType.StoredProcedure

                ' These parameters are shared by the add and edit procedures. Their sizes fix the
                ' column widths the procedures receive, for example three characters for the unit
                ' code.
                .Parameters.Add("@Caption", SqlDbType.NVarChar, 200).Value = Caption
                .Parameters.Add("@FullCaption", SqlDbType.NVarChar, 255).Value = FullCaption
                .Parameters.Add("@Unit", SqlDbType.NChar, 3).Value = Unit
                .Parameters.Add("@Group", SqlDbType.NChar, 5).Value = Group
                .Parameters.Add("@CPACode", SqlDbType.NVarChar, 10).Value = CPACode
                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntAcc
                .Parameters.Add("@ExpMethod", SqlDbType.Char, 1).Value = ExpenseMethod
                .Parameters.Add("@Descr", SqlDbType.NVarChar, 255).Value = Description
                .Parameters.Add("@BarCode", SqlDbType.NVarChar, 20).Value = BarCode
                .Parameters.Add("@ExternalCode", SqlDbType.NVarChar, 20).Value = ExternalCode
                .Parameters.Add("@VAT", SqlDbType.Bit).Value = VAT

                .Parameters.Add("@MinQTY", SqlDbType.Money).Value = MinQTY
                .Parameters.Add("@MaxQTY", SqlDbType.Money).Value = MaxQTY
                .Parameters.Add("@Coeff", SqlDbType.SmallMoney).Value = Coeff
                .Parameters.Add("@MTSaleExpenseAcc", SqlDbType.NVarChar, 12).Value = MTSaleExpenseAcc
                .Parameters.Add("@MTSaleIncomeAcc", SqlDbType.NVarChar, 12).Value = MTSaleIncomeAcc
                .Parameters.Add("@MTRetailSaleIncomeAcc", SqlDbType.NVarChar, 12).Value = MTRetailSaleIncomeAcc
                .Parameters.Add("@EcoFeeRate", SqlDbType.SmallMoney).Value = EcoFeeRate

                If HasExtension Then
                    body = Extension.ToXML()
                End If

                ' Blank XML is stored as NULL, which matches InnerLoad's IsDBNull test on fBODY.
                With .Parameters.Add("@BODY", SqlDbType.NVarChar, 3000)
                    If String.IsNullOrWhiteSpace(body) Then
                        .Value = DBNull.Value
                    Else
                        .Value = body
                    End If
                End With

                ' Edit path with an optimistic check. The loaded TS goes in as @TSI and the
                ' procedure returns the new version in @TSO. An @RowCount of 0 means the row
                ' changed or disappeared since it was loaded.
                If StoredInDb Then
                    .CommandText = "asp_editMT"

                    .Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
                    .Parameters.Add("@TSI", SqlDbType.VarBinary, 8).Value = TS
                    .Parameters.Add("@TSO", SqlDbType.VarBinary, 8).Direction = ParameterDirection.Output
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output

                    .ExecuteNonQuery()
                    If CInt(cMT.Parameters("@RowCount").Value) = 0 Then
                        Throw New ASException(Core.Resources.RowChangedWhenEdited)
                    End If
                    ' This version is replaced by the one StoreMTImage returns, because the image
                    ' update changes the row again.
                    newTS = DirectCast(.Parameters("@TSO").Value, Byte())

                    ' Prices are written only outside group edits and only when
                    ' IsAloneOrAbsentPricesByDate returns True. Otherwise the stored prices stay
                    ' unchanged.
                    If Not sr.IsGroupEdited Then
                        Dim prList As New List(Of QuataVik.Accountant.BusinessObjects.Directories.PriceListsRow)
                        If BOS.CS.IsAloneOrAbsentPricesByDate(False, MTID, prList) Then
                            BOS.CS.StorePrices(False, prList, MTID, MTCode, Price, RetailPrice, CurrCode, CurrPrice)
                        End If
                    End If

                    ' Runs only when editing, because a newly added material has no MTHI rows yet.
                    If UpdateSyntAccInMTHI Then
                        UpdateSyntAccMTHI(SyntAcc)
                    End If
                Else
                    ' Add path. The procedure returns the new row version, a status and the new
                    ' identity. @Status = 2 means the code already exists.
                    .CommandText = "asp_addMT"

                    .Parameters.Add("@MTCode", SqlDbType.NVarChar, 20).Value = MTCode
                    .Parameters.Add("@B2BExported", SqlDbType.Bit).Value = False
                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Direction = ParameterDirection.Output
                    .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                    .Parameters.Add("@MTID", SqlDbType.Int).Direction = ParameterDirection.Output

                    .ExecuteNonQuery()
                    If CInt(.Parameters("@Status").Value) = 2 Then
                        Throw New ASException(String.Format(Core.Resources.RowWithCodeAlreadyExists, MTCode, Resources.Resources.MaterialValue))
                    End If
                    ' The new ID must be taken before StorePrices and StoreMTImage, since both
                    ' address the row by MTID.
                    MTID = CInt(.Parameters("@MTID").Value)
                    newTS = DirectCast(.Parameters("@TS").Value, Byte())

                    ' A new material has no existing price rows, so Nothing is passed instead of a
                    ' list.
                    BOS.CS.StorePrices(False, Nothing, MTID, MTCode, Price, RetailPrice, CurrCode, CurrPrice)
                End If
            End With
        End Using
        ' The image update is the last write to MATERIALS, and its OUTPUT clause returns the
        ' latest row version. Keeping this value in TS lets the next edit pass the concurrency
        ' check.
        newTS = StoreMTImage()

        ' Writes the directory log entry for this material with the store request.
        MyBase.WriteToDirLog(sr, MTID, "")

        ' Store, Delete, EditOnlyMTCode and EditB2BData each call this after a successful change.
        BOS.Cache.Materials.UpdateTS()

        ' TS and StoredInDb change only after every step above succeeds. An exception earlier
        ' leaves them as they were, although the add path may already have set MTID.
        Me.TS = newTS
        StoredInDb = True
    End Sub

    ''' <summary>
    ''' Fills the account only in MTHI rows of this material whose fACC is blank after trimming. For
    ''' example, a row with fACC " " receives SyntheticAcc, while a row that already has an account
    ''' is left alone.
    ''' </summary>
    Private Sub UpdateSyntAccMTHI(SyntheticAcc As String)
        Using cHas As New SqlClient.SqlCommand
            With cHas
                .Connection = BOS.Connection
                .CommandText = " UPDATE MTHI SET fACC = @SyntAcc " &
                    " WHERE fMTID = @MTID AND RTRIM(LTRIM(fACC)) = '' "
                .Parameters.Add("@SyntAcc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                .Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Writes Img, or NULL when Img is Nothing, and returns the row version from the OUTPUT clause.
    ''' ExecuteScalar takes the first column of the first output row, and if no row matches MTID the
    ''' result is Nothing.
    ''' </summary>
    Private Function StoreMTImage() As Byte()
        Dim TS As Byte()
        Using cMT As New SqlClient.SqlCommand
            With cMT
                .Connection = BOS.Connection
                If Img IsNot Nothing Then
                    .CommandText = " UPDATE MATERIALS SET fIMAGE = @Img " &
                   " OUTPUT inserted.fTS WHERE fMTID = @MTID "
                    ' AddWithValue infers the parameter type from the Byte array.
                    .Parameters.AddWithValue("@Img", Img)
                Else
                    .CommandText = " UPDATE MATERIALS SET fIMAGE = NULL " &
              " OUTPUT inserted.fTS WHERE fMTID = @MTID "
                End If
                .Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
                TS = CType(.ExecuteScalar, Byte())
            End With
        End Using
        Return TS
    End Function

    ''' <summary>
    ''' Creates a new, unstored copy, so a later Store on it takes the add path. MTID, MTCode, Img,
    ''' TS, the unit detail fields and the three sale and expense accounts are not copied. Prices
    ''' are read fresh from the database for this material's MTID rather than taken from the
    ''' in-memory price properties.
    ''' </summary>
    Public Function Clone() As Material
        Dim mt As Material = New Material(BOS)
        With mt
            .Caption = Caption
            .FullCaption = FullCaption
            .Unit = Unit
            .Group = Group
            .CPACode = CPACode
            .SyntAcc = SyntAcc
            .Description = Description
            .ExternalCode = ExternalCode
            .VAT = VAT
            .MinQTY = MinQTY
            .MaxQTY = MaxQTY
            .ExpenseMethod = ExpenseMethod
            .Coeff = Coeff
            .EcoFeeRate = EcoFeeRate
            .BarCode = BarCode

            Dim prList As New List(Of QuataVik.Accountant.BusinessObjects.Directories.PriceListsRow)
            If BOS.CS.IsAloneOrAbsentPricesByDate(False, MTID, prList) Then
                If prList.Count > 0 Then
                    For Each p In prList
                        ' The same type mapping as in InnerLoad: "1" is Price, "2" is RetailPrice
                        ' and "3" is the currency price with its code.
                        If p.Type = "2" Then
                            .RetailPrice = p.Price
                        ElseIf p.Type = "1" Then
                            .Price = p.Price
                        ElseIf p.Type = "3" Then
                            .CurrPrice = p.Price
                            .CurrCode = p.CurrCode   'Valutay
                        End If
                    Next
                End If
            End If

            If HasExtension Then
                ' The extension is cloned, so the copy's extension values are kept apart from this
                ' object's.
                .Extension = Extension.Clone
            End If
        End With
        Return mt
    End Function

    ''' <summary>
    ''' Maps this material to a single exchange object and returns it as a one-element array. The
    ''' image is written as Base64 text only when present. Prices are queried from the database
    ''' rather than taken from the in-memory properties, using the same type mapping as the load.
    ''' </summary>
    Public Overrides Function PrepareToExport() As Core.Exchange.ExchangeBase()
        Dim exMaterial As New Exchange.Material
        With exMaterial
            .Code = MTCode
            .Name = Caption
            .LongName = FullCaption
            .Unit = Unit
            .Group = Group
            .CPACode = CPACode
            .Acc = SyntAcc
            .MTSaleIncomeAcc = MTSaleIncomeAcc
            .MTRetailSaleIncomeAcc = MTRetailSaleIncomeAcc
            .MTSaleExpenseAcc = MTSaleExpenseAcc
            .ExpMethod = ExpenseMethod
            .Description = Description
            .BarCode = BarCode
            .ExternalCode = ExternalCode
            .VAT = VAT
            .MinQTY = MinQTY
            .MaxQTY = MaxQTY
            .Coeff = Coeff
            If Img IsNot Nothing Then
                .Image = Convert.ToBase64String(Img)
            End If
            Dim pricesList As New List(Of QuataVik.Accountant.BusinessObjects.Directories.PriceListsRow)
            If BOS.CS.IsAloneOrAbsentPricesByDate(False, MTID, pricesList) Then
                For Each p In pricesList
                    If p.Type = "2" Then
                        .RetailPrice = p.Price
                    ElseIf p.Type = "1" Then
                        .Price = p.Price
                    ElseIf p.Type = "3" Then
                        .CurrencyPrice = p.Price
                        .CurrencyCode = p.CurrCode
                    End If
                Next
            End If
            If HasExtension Then
                .Extension = Extension.ToExchange("http://www.quatavik.am/Accountant/6.0")
            End If
        End With
        Return {exMaterial}
    End Function

    ''' <summary>
    ''' Runs two checks in order, with True and then with False, each with its own message. The
    ''' first one that finds data throws. Store calls this before allowing an expense method change
    ''' to or from "5", and ValidateDelete calls it first.
    ''' </summary>
    Public Sub CheckOperationsWithMT()
        If BOS.CS.ExistInHIOrREST(MTID, True) Then
            Throw New ASException(String.Format(Resources.Resources.MTExixstsOperations, MTCode))
        End If

        If BOS.CS.ExistInHIOrREST(MTID, False) Then
            Throw New ASException(String.Format(Resources.Resources.QWExixstsOperations, MTCode))
        End If
    End Sub

    ''' <summary>
    ''' Runs every delete check in order and throws at the first reference found. The ByRef flag is
    ''' set only when all checks pass, and tells whether MTCOMPLECTS has rows with this material as
    ''' fMTDESTID.
    ''' </summary>
    Public Sub ValidateDelete(ByRef bHasMTCodeAlsoCOMPLECTS As Boolean)
        CheckOperationsWithMT()

        ' x receives the related material ID from the check. It is used only to look up a code for
        ' the message, which falls back to an empty string when the cache has no entry.
        Dim x As Integer = -1
        If BOS.CS.ExistInMTCOMPLECTS(MTID, True, x) Then
            Dim mtCompl = BOS.Cache.Materials.GetMaterialByID(x, True)
            Throw New ASException(
                 String.Format(Resources.Resources.InMTComplect, MTCode, If(mtCompl Is Nothing, "", mtCompl.MTCode)))
        End If

        Dim y As Integer = -1
        ' y receives a partner ID, and that partner's code is put in the message. An empty string
        ' is used when the partner is not cached.
        If BOS.CS.ExistInPartnersMT("1", MTID, y) Then
            Dim partnerMTCode = BOS.Cache.Partners.GetPartnerByID(y, True)
            Throw New ASException(
                 String.Format(Resources.Resources.ExistPartMTWithMT, MTCode, If(partnerMTCode Is Nothing, "", partnerMTCode.PartCode)))
        End If

        Using cHas As New SqlClient.SqlCommand
            With cHas
                .Connection = BOS.Connection()
                .CommandTimeout = BOS.ReportQueryTimeout
                ' DocumentState.Deleted is concatenated into the SQL text as its numeric value, so
                ' documents in the deleted state never block deletion. IF EXISTS always returns a
                ' single 1 or 0.
                .CommandText = " IF EXISTS(SELECT * FROM DOCUMENTS " &
                               " WHERE fMTID = @MTID   " &
                               " AND NOT fDOCSTATE = " & DocumentState.Deleted & ")" &
                               " SELECT 1 ELSE SELECT 0 "
                .Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
                If CShort(.ExecuteScalar) > 0 Then
                    Throw New ASException(String.Format(Resources.Resources.ExistDocumentWithSpecifiedMaterial, MTCode))
                End If

                ' Returns the type of one non-deleted income document that lists the material.
                ' With no rows, ExecuteScalar returns Nothing and CByte turns that into 0. Only
                ' the two income types listed below raise an error, and any other type value
                ' passes.
                .CommandText = " SELECT Top(1) fDOCTYPE FROM MTINCOMELIST AS LIST " &
                               "              INNER JOIN DOCUMENTS AS D " &
                               "                      ON (LIST.fISN = D.fISN) " &
                               " WHERE LIST.fMTID = @MTID   " &
                               " AND NOT D.fDOCSTATE = " & DocumentState.Deleted
                Select Case CByte(.ExecuteScalar)
                    Case DocumentType.MTIncomeDoc
                        Throw New ASException(String.Format(Resources.Resources.ExistTypeOfDocumentWithSpecifiedMaterial, MTCode,
                            Core.Resources.DocMTIncomeShort))
                    Case DocumentType.QWIncomeDoc
                        Throw New ASException(String.Format(Resources.Resources.ExistTypeOfDocumentWithSpecifiedMaterial, MTCode,
                            Resources.Resources.DOcQWIncome))
                End Select

                ' The checks that follow reuse one command and its @MTID parameter. Each probes
                ' one document-line table joined to DOCUMENTS, skips deleted documents, and names
                ' the document kind in the message.
                .CommandText = " IF EXISTS(SELECT * FROM MTINCOMEREMLIST AS LIST " &
                               "              INNER JOIN DOCUMENTS AS D " &
                               "                      ON (LIST.fISN = D.fISN) " &
                               " WHERE LIST.fMTID = @MTID   " &
                               " AND NOT D.fDOCSTATE = " & DocumentState.Deleted & ")" &
                               " SELECT 1 ELSE SELECT 0 "
                If CShort(.ExecuteScalar) > 0 Then
                    Throw New ASException(String.Format(Resources.Resources.ExistTypeOfDocumentWithSpecifiedMaterial, MTCode,
                                                        Resources.Resources.DocMTIncomeRem))
                End If

                .CommandText = " IF EXISTS(SELECT * FROM MTEXPENSELIST AS LIST " &
                               "              INNER JOIN DOCUMENTS AS D " &
                               "                      ON (LIST.fISN = D.fISN) " &
                               " WHERE LIST.fMTID = @MTID   " &
                               " AND NOT D.fDOCSTATE = " & DocumentState.Deleted & ")" &
                               " SELECT 1 ELSE SELECT 0 "
                If CShort(.ExecuteScalar) > 0 Then
                    Throw New ASException(String.Format(Resources.Resources.ExistTypeOfDocumentWithSpecifiedMaterial, MTCode,
                                                        Core.Resources.DocMTExpenseShort))
                End If

                .CommandText = " IF EXISTS(SELECT * FROM MTMOVELIST AS LIST " &
                               "              INNER JOIN DOCUMENTS AS D " &
                               "                      ON (LIST.fISN = D.fISN) " &
                               " WHERE LIST.fMTID = @MTID   " &
                               " AND NOT D.fDOCSTATE = " & DocumentState.Deleted & ")" &
                               " SELECT 1 ELSE SELECT 0 "
                If CShort(.ExecuteScalar) > 0 Then
                    Throw New ASException(String.Format(Resources.Resources.ExistTypeOfDocumentWithSpecifiedMaterial, MTCode,
                                                       Resources.Resources.DocMTMoveShort))
                End If

                .CommandText = " IF EXISTS(SELECT * FROM MTSTOCKTAKINGLIST AS LIST " &
                               "              INNER JOIN DOCUMENTS AS D " &
                               "                      ON (LIST.fISN = D.fISN) " &
                               " WHERE LIST.fMTID = @MTID   " &
                               " AND NOT D.fDOCSTATE = " & DocumentState.Deleted & ")" &
                               " SELECT 1 ELSE SELECT 0 "
                If CShort(.ExecuteScalar) > 0 Then
                    Throw New ASException(String.Format(Resources.Resources.ExistTypeOfDocumentWithSpecifiedMaterial, MTCode,
                                                       Resources.Resources.DocMTStockTakingShort))
                End If
                .CommandText = " IF EXISTS(SELECT * FROM MTOVERHEADEXPLIST AS LIST " &
                               "              INNER JOIN DOCUMENTS AS D " &
                               "                      ON (LIST.fISN = D.fISN) " &
                               " WHERE LIST.fMTID = @MTID   " &
                               " AND NOT D.fDOCSTATE = " & DocumentState.Deleted & ")" &
                               " SELECT 1 ELSE SELECT 0 "
                If CShort(.ExecuteScalar) > 0 Then
                    Throw New ASException(String.Format(Resources.Resources.ExistTypeOfDocumentWithSpecifiedMaterial, MTCode,
                                                        Core.Resources.DocMTOverheadExpShort))
                End If

                .CommandText = " IF EXISTS(SELECT * FROM MTREVALUATIONLIST AS LIST " &
                               "              INNER JOIN DOCUMENTS AS D " &
                               "                      ON (LIST.fISN = D.fISN) " &
                               " WHERE LIST.fMTID = @MTID   " &
                               " AND NOT D.fDOCSTATE = " & DocumentState.Deleted & ")" &
                               " SELECT 1 ELSE SELECT 0 "
                If CShort(.ExecuteScalar) > 0 Then
                    Throw New ASException(String.Format(Resources.Resources.ExistTypeOfDocumentWithSpecifiedMaterial, MTCode,
                                                       Resources.Resources.DocMTRevalShort))
                End If

                .CommandText = " IF EXISTS(SELECT * FROM MTDECOMPLECTATIONLIST AS LIST " &
                                "              INNER JOIN DOCUMENTS AS D " &
                                "                      ON (LIST.fISN = D.fISN) " &
                                " WHERE LIST.fMTID = @MTID   " &
                                " AND NOT D.fDOCSTATE = " & DocumentState.Deleted & ")" &
                                " SELECT 1 ELSE SELECT 0 "
                If CShort(.ExecuteScalar) > 0 Then
                    Throw New ASException(String.Format(Resources.Resources.ExistTypeOfDocumentWithSpecifiedMaterial, MTCode,
                                                        Resources.Resources.DocMTDeComplectationShort))
                End If

                .CommandText = " IF EXISTS(SELECT * FROM MTVATCORRECTIONLIST AS LIST " &
                               "              INNER JOIN DOCUMENTS AS D " &
                               "                      ON (LIST.fISN = D.fISN) " &
                                " WHERE LIST.fMTID = @MTID   " &
                               " AND NOT D.fDOCSTATE = " & DocumentState.Deleted & ")" &
                               " SELECT 1 ELSE SELECT 0 "
                If CShort(.ExecuteScalar) > 0 Then
                    Throw New ASException(String.Format(Resources.Resources.ExistTypeOfDocumentWithSpecifiedMaterial, MTCode,
                                                        Resources.Resources.MTVATCorrectionDoc))
                End If

                .CommandText = " IF EXISTS(SELECT * FROM QWINCOMEREMLIST AS LIST " &
                               "              INNER JOIN DOCUMENTS AS D " &
                               "                      ON (LIST.fISN = D.fISN) " &
                               " WHERE LIST.fMTID = @MTID   " &
                               " AND NOT D.fDOCSTATE = " & DocumentState.Deleted & ")" &
                               " SELECT 1 ELSE SELECT 0 "
                If CShort(.ExecuteScalar) > 0 Then
                    Throw New ASException(String.Format(Resources.Resources.ExistTypeOfDocumentWithSpecifiedMaterial, MTCode, Resources.Resources.DocQWIncomeShort))
                End If

                .CommandText = " IF EXISTS(SELECT * FROM MTIMPORTDECLARATIONLIST AS LIST " &
                              "              INNER JOIN DOCUMENTS AS D " &
                              "                      ON (LIST.fISN = D.fISN) " &
                              " WHERE LIST.fMTID = @MTID   " &
                              " AND NOT D.fDOCSTATE = " & DocumentState.Deleted & ")" &
                              " SELECT 1 ELSE SELECT 0 "
                If CShort(.ExecuteScalar) > 0 Then
                    Throw New ASException(String.Format(Resources.Resources.ExistTypeOfDocumentWithSpecifiedMaterial, MTCode,
                                                        Resources.Resources.DocMTImportDeclaration))
                End If

                ' Invoice lines hold several item kinds, so the filter matches fITEMTYPE as well
                ' as fITEMID. @ItemType is added once here and only reassigned afterwards, because
                ' adding the same name again would duplicate the parameter.
                .CommandText = " IF EXISTS(SELECT * FROM MTINVOICELIST AS LIST " &
                              "              INNER JOIN DOCUMENTS AS D " &
                              "                      ON (LIST.fISN = D.fISN) " &
                              " WHERE LIST.fITEMTYPE = @ItemType AND LIST.fITEMID = @MTID   " &
                              " AND NOT D.fDOCSTATE = " & DocumentState.Deleted & ")" &
                              " SELECT 1 ELSE SELECT 0 "
                .Parameters.Add("@ItemType", SqlDbType.Char, 1).Value = CStr(InvoiceRowType.Materials)
                If CShort(.ExecuteScalar) > 0 Then
                    Throw New ASException(String.Format(Resources.Resources.ExistTypeOfDocumentWithSpecifiedMaterial, MTCode, Core.Resources.Invoice))
                End If

                .CommandText = " IF EXISTS(SELECT * FROM MTRETFROMCUSTLIST AS LIST " &
                               "              INNER JOIN DOCUMENTS AS D " &
                               "                      ON (LIST.fISN = D.fISN) " &
                               " WHERE LIST.fITEMTYPE = @ItemType AND LIST.fITEMID = @MTID   " &
                               " AND NOT D.fDOCSTATE = " & DocumentState.Deleted & ")" &
                               " SELECT 1 ELSE SELECT 0 "
                .Parameters("@ItemType").Value = CStr(InvoiceRowType.Materials)
                If CShort(.ExecuteScalar) > 0 Then
                    Throw New ASException(String.Format(Resources.Resources.ExistTypeOfDocumentWithSpecifiedMaterial, MTCode, Resources.Resources.DocMTReturnFromCustomer))
                End If

                .CommandText = " IF EXISTS(SELECT * FROM MTCOMPLECTATIONLIST AS LIST " &
                             "              INNER JOIN DOCUMENTS AS D " &
                             "                      ON (LIST.fISN = D.fISN) " &
                             " WHERE LIST.fITEMTYPE = @ItemType AND LIST.fITEMID = @MTID   " &
                             " AND NOT D.fDOCSTATE = " & DocumentState.Deleted & ")" &
                             " SELECT 1 ELSE SELECT 0 "

                ' For the complectation table the item type is set to the literal "1".
                .Parameters("@ItemType").Value = "1"
                If CShort(.ExecuteScalar) > 0 Then
                    Throw New ASException(String.Format(Resources.Resources.ExistTypeOfDocumentWithSpecifiedMaterial, MTCode, Resources.Resources.DocMTComplectationShort))
                End If
            End With
        End Using

        ' Set last, so the caller sees the flag only after every check has passed.
        bHasMTCodeAlsoCOMPLECTS = HasMTCodeAlsoCOMPLECTS()

    End Sub

    ''' <summary>
    ''' Starts a BOS transaction, validates, and then deletes in order: complect links, price list,
    ''' parties, then the material itself through asp_deleteMT. Log and cache updates follow, and
    ''' the commit comes last, so every statement, including the validation queries, runs inside the
    ''' transaction.
    ''' </summary>
    Public Overrides Sub Delete(Optional isFullDelete As Boolean = False)
        BOS.BeginTrans()
        Dim bHasMTCodeAlsoCOMPLECTS As Boolean
        ValidateDelete(bHasMTCodeAlsoCOMPLECTS)

        Using cMT As New SqlClient.SqlCommand
            With cMT
                .Connection = BOS.Connection()
                ' Removes complect rows in which this material is the destination, the same rows
                ' HasMTCodeAlsoCOMPLECTS detects.
                .CommandText = "DELETE FROM MTCOMPLECTS WHERE fMTDESTID = @MTID "
                .Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
                .ExecuteNonQuery()

                .CommandText = "DELETE FROM MTPRICELIST WHERE fMTID = @MTID "
                .ExecuteNonQuery()

                .CommandText = "DELETE FROM PARTIES WHERE fMTID = @MTID "
                .ExecuteNonQuery()

                .CommandText = "DELETE FROM QWPARTIES WHERE fMTID = @MTID "
                .ExecuteNonQuery()

                ' ValidateDelete rejects only lines whose documents are not deleted, so lines of
                ' deleted documents can still reference the material. Switching these foreign keys
                ' to NOCHECK lets asp_deleteMT remove the row while such lines remain.
                .CommandText = "ALTER TABLE MTINCOMELIST NOCHECK CONSTRAINT FK_MTINCOMELIST_fMTID "
                .ExecuteNonQuery()
                .CommandText = "ALTER TABLE MTINCOMEREMLIST NOCHECK CONSTRAINT FK_MTINCOMEREMLIST_fMTID "
                .ExecuteNonQuery()
                .CommandText = "ALTER TABLE MTDECOMPLECTATIONLIST NOCHECK CONSTRAINT FK_MTDECOMPLECTATIONLIST_fMTID "
                .ExecuteNonQuery()
                .CommandText = "ALTER TABLE MTEXPENSELIST NOCHECK CONSTRAINT FK_MTEXPENSELIST_fMTID "
                .ExecuteNonQuery()
                .CommandText = "ALTER TABLE MTMOVELIST NOCHECK CONSTRAINT FK_MTMOVELIST_fMTID "
                .ExecuteNonQuery()
                .CommandText = "ALTER TABLE MTSTOCKTAKINGLIST NOCHECK CONSTRAINT FK_MTSTOCKTAKINGLIST_fMTID "
                .ExecuteNonQuery()
                .CommandText = "ALTER TABLE MTOVERHEADEXPLIST NOCHECK CONSTRAINT FK_MTOVERHEADEXPLIST_fMTID "
                .ExecuteNonQuery()
                .CommandText = "ALTER TABLE MTREVALUATIONLIST NOCHECK CONSTRAINT FK_MTREVALUATIONLIST_fMTID "
                .ExecuteNonQuery()
                .CommandText = "ALTER TABLE QWINCOMEREMLIST NOCHECK CONSTRAINT FK_QWINCOMEREMLIST_fMTID "
                .ExecuteNonQuery()

                .CommandText = "ALTER TABLE MTIMPORTDECLARATIONLIST NOCHECK CONSTRAINT FK_MTIMPORTDECLARATIONLIST_fMTID "
                .ExecuteNonQuery()
                .CommandText = "ALTER TABLE MTVATCORRECTIONLIST NOCHECK CONSTRAINT FK_MTVATCORRECTIONLIST_fMTID "
                .ExecuteNonQuery()
                ' The same command is switched to the stored procedure. The @MTID parameter
                ' already attached is reused, and TS is sent as @TS for the concurrency check.
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_deleteMT"
                .CommandTimeout = BOS.ReportQueryTimeout
                .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                .ExecuteNonQuery()
                ' RowCount is read here but acted on only after the constraints are switched back
                ' to CHECK, so the error below is raised with the constraints already re-enabled.
                Dim RowCount = CInt(.Parameters("@RowCount").Value)

                .CommandType = CommandType.Text
                .CommandText = "ALTER TABLE MTINCOMELIST CHECK CONSTRAINT FK_MTINCOMELIST_fMTID "
                .ExecuteNonQuery()
                .CommandText = "ALTER TABLE MTINCOMEREMLIST CHECK CONSTRAINT FK_MTINCOMEREMLIST_fMTID "
                .ExecuteNonQuery()
                .CommandText = "ALTER TABLE MTDECOMPLECTATIONLIST CHECK CONSTRAINT FK_MTDECOMPLECTATIONLIST_fMTID "
                .ExecuteNonQuery()
                .CommandText = "ALTER TABLE MTEXPENSELIST CHECK CONSTRAINT FK_MTEXPENSELIST_fMTID "
                .ExecuteNonQuery()
                .CommandText = "ALTER TABLE MTMOVELIST CHECK CONSTRAINT FK_MTMOVELIST_fMTID "
                .ExecuteNonQuery()
                .CommandText = "ALTER TABLE MTSTOCKTAKINGLIST CHECK CONSTRAINT FK_MTSTOCKTAKINGLIST_fMTID "
                .ExecuteNonQuery()
                .CommandText = "ALTER TABLE MTOVERHEADEXPLIST CHECK CONSTRAINT FK_MTOVERHEADEXPLIST_fMTID "
                .ExecuteNonQuery()
                .CommandText = "ALTER TABLE MTREVALUATIONLIST CHECK CONSTRAINT FK_MTREVALUATIONLIST_fMTID "
                .ExecuteNonQuery()
                .CommandText = "ALTER TABLE QWINCOMEREMLIST CHECK CONSTRAINT FK_QWINCOMEREMLIST_fMTID "
                .ExecuteNonQuery()
                .CommandText = "ALTER TABLE MTIMPORTDECLARATIONLIST CHECK CONSTRAINT FK_MTIMPORTDECLARATIONLIST_fMTID "
                .ExecuteNonQuery()
                .CommandText = "ALTER TABLE MTVATCORRECTIONLIST CHECK CONSTRAINT FK_MTVATCORRECTIONLIST_fMTID "
                .ExecuteNonQuery()


                ' A count of 0 means the row version no longer matched, because the material was
                ' changed or removed after loading.
                If RowCount = 0 Then
                    Throw New ASException(Core.Resources.RowChangedWhenDeleted)
                End If
            End With
        End Using
        ' Base cleanup runs with True, followed by removal of this material's directory log
        ' entries.
        MyBase.Delete(True)
        MyBase.DeleteFromDirLog(MTID)

        BOS.Cache.Materials.UpdateTS()

        BOS.CommitTrans()
    End Sub

    ''' <summary>
    ''' Returns True when any MTCOMPLECTS row has this material as fMTDESTID, using the same 1-or-0
    ''' IF EXISTS pattern as ValidateDelete.
    ''' </summary>
    Private Function HasMTCodeAlsoCOMPLECTS() As Boolean
        Dim has As Boolean
        Using cHas As New SqlClient.SqlCommand
            With cHas
                .Connection = BOS.Connection()
                .CommandTimeout = BOS.ReportQueryTimeout
                .CommandText = " IF EXISTS(SELECT * FROM MTCOMPLECTS " &
                               " WHERE fMTDESTID = @MTID) " &
                               " SELECT 1 ELSE SELECT 0 "
                .Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
                has = CShort(.ExecuteScalar) > 0
            End With
        End Using
        Return has
    End Function

    Public Sub EditOnlyMTCode(NewMTCode As String)
        Using cMT As New SqlClient.SqlCommand
            With cMT
                .Connection = BOS.Connection()
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_EditOnlyMTCode"
                .Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
                .Parameters.Add("@NewMTCode", SqlDbType.NVarChar, 20).Value = NewMTCode
                .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                .ExecuteNonQuery()
                If CInt(.Parameters("@Status").Value) = 2 Then
                    Throw New ASException(String.Format(Core.Resources.RowWithCodeAlreadyExists, NewMTCode, Resources.Resources.MaterialValue))
                End If
                If CInt(.Parameters("@RowCount").Value) = 0 Then
                    Throw New ASException(Core.Resources.RowChangedWhenEdited)
                End If
            End With
        End Using

        ' The log text is built while MTCode still holds the old code, which is why the property
        ' is assigned only after logging. NewMTCode is used as given, without the trimming Store
        ' applies.
        MyBase.WriteToDirLogInner(DirectoriesLogOp.EditedOnlyCodeOfDirectories, MTID, Core.Resources.OldCode & " - " & MTCode & ", " & Core.Resources.NewCode & " - " & NewMTCode)
        BOS.Cache.Materials.UpdateTS()
        MTCode = NewMTCode
    End Sub

    Public Sub EditB2BData(value As Boolean)
        Using cMT As New SqlClient.SqlCommand
            With cMT
                .Connection = BOS.Connection()
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_EditB2BData"
                .Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
                .Parameters.Add("@B2BExported", SqlDbType.Bit).Value = value
                .Parameters.Add("@TSI", SqlDbType.VarBinary, 8).Value = TS
                .Parameters.Add("@TSO", SqlDbType.VarBinary, 8).Direction = ParameterDirection.Output
                .ExecuteNonQuery()
                ' Without this update the next Store would send a stale @TSI and get a row count
                ' of 0.
                TS = DirectCast(.Parameters("@TSO").Value, Byte())
            End With
        End Using
        BOS.Cache.Materials.UpdateTS()
    End Sub

End Class
