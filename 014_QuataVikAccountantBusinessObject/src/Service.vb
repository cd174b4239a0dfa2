' Represents one service record and manages its whole lifecycle against the database. It loads a
' SERVICES row joined to its QNTUNIT unit, and can optionally add the current price-list values.
' Store validates the fields, then inserts or edits the row through stored procedures, chosen by
' StoredInDb. It also clones, exports, checks whether the service is still referenced before
' deleting, and deletes. The methods share the TS row-version buffer for optimistic concurrency:
' each write sends the TS read earlier and keeps the new one returned. A service must therefore be
' loaded or stored before Store (edit path), Delete, EditOnlyServCode or EditB2BData is called on
' it.
Imports System.Data.SqlClient

Imports QuataVik.Core
Imports QuataVik.Core.Exchange

Public Class Service
    Inherits AccountantPersistableObject

    ''' <summary>
    ''' Chooses both the WHERE condition and the not-found message in InnerLoad; ByBarCode is
    ''' reached only through LoadByBarCode.
    ''' </summary>
    Public Enum LoadingMode
        ByServiceId = 1
        ByServiceCode = 2
        ByBarCode = 3
    End Enum

    Public Property ServID As Int32
    Public Property ServCode As String
    Public Property Caption As String
    Public Property Unit As String
    ''' <summary>
    ''' Stays -1 until a load copies QNTUNIT.fUNITID; Store never sends it, only the unit code in
    ''' Unit.
    ''' </summary>
    Public Property UnitID As Int16
    Public Property UnitCaption As String
    Public Property UnitBrief As String
    Public Property UnitFraction As Boolean
    Public Property CPACode As String
    Public Property SyntAcc As String
    Public Property FullCaption As String
    ''' <summary>
    ''' Price, RetailPrice, CurrPrice and CurrCode are not columns of the SERVICES query; they come
    ''' from price-list rows and are saved through StorePrices, not the service procedures.
    ''' </summary>
    Public Property Price As Decimal
    Public Property RetailPrice As Decimal
    Public Property CurrCode As String
    Public Property CurrPrice As Decimal
    Public Property BarCode As String
    Public Property VAT As Boolean
    ''' <summary>
    ''' Read on load but never written by Store; new rows are inserted with False and only
    ''' EditB2BData changes it in the database.
    ''' </summary>
    Public Property ExportedToB2B As Boolean

    ''' <summary>
    ''' Arajin basic constructor
    ''' </summary>
    Public Sub New(ByVal BOS As BusinessObjectsServer)
        MyBase.New(BOS)

        ' Strings start empty rather than Nothing, so the Trim and IsNullOrWhiteSpace calls in
        ' Store work on a fresh object.
        Me.ServCode = ""
        Me.Caption = ""
        Me.Unit = ""
        Me.UnitID = -1
        Me.UnitCaption = ""
        Me.UnitBrief = ""
        Me.UnitFraction = False
        Me.CPACode = ""
        Me.SyntAcc = ""
        Me.FullCaption = ""
        Me.CurrCode = ""
        Me.BarCode = ""
        Me.ExportedToB2B = False
        ' New services default to subject to VAT.
        Me.VAT = True
        Me.ExtensionDefinition = BOS.MetaDataInfo.GetDocumentExtensionDefinition("Service")
    End Sub

    ''' <summary>
    ''' Costructor for loading an object with the given ServID
    ''' </summary>
    Public Sub New(ByVal BOS As BusinessObjectsServer, ByVal ServID As Int32, Optional ByVal bLoadPrices As Boolean = False, Optional ByVal bWithRaiseError As Boolean = True)
        ' Loads immediately. With bWithRaiseError False a missing row leaves the defaults in place
        ' and StoredInDb is not set, so a later Store would take the insert path.
        Me.New(BOS)
        InnerLoad(LoadingMode.ByServiceId, "", ServID, bLoadPrices, bWithRaiseError)
    End Sub

    ''' <summary>
    ''' Costructor for loading an object with the given ServCode
    ''' </summary>
    Public Sub New(ByVal BOS As BusinessObjectsServer, ByVal ServiceCode As String, Optional ByVal bLoadPrices As Boolean = False, Optional ByVal bWithRaiseError As Boolean = True)
        Me.New(BOS)
        ' The -1 ID is ignored in this mode; only the code is used as the filter.
        InnerLoad(LoadingMode.ByServiceCode, ServiceCode, -1, bLoadPrices, bWithRaiseError)
    End Sub

    ''' <summary>
    ''' Returns False instead of throwing when bWithRaiseError is False and no service has this bar
    ''' code; prices are never loaded here.
    ''' </summary>
    Public Function LoadByBarCode(ByVal BarCode As String, Optional ByVal bWithRaiseError As Boolean = True) As Boolean
        Return InnerLoad(LoadingMode.ByBarCode, BarCode, -1, False, bWithRaiseError)
    End Function

    ''' <summary>
    ''' Returns True when a row was found; it throws or returns False otherwise, according to
    ''' bWithRaiseError.
    ''' </summary>
    Private Function InnerLoad(ByVal mode As LoadingMode, ByVal codeOrBarCode As String, ByVal intServID As Int32, Optional ByVal bLoadPrices As Boolean = False, Optional ByVal bWithRaiseError As Boolean = True) As Boolean
        Dim bRes As Boolean = True

        Using sc As New SqlCommand()
            With sc
                .Connection = BOS.Connection()
                .CommandTimeout = BOS.ReportQueryTimeout
                ' The INNER JOIN means a service whose fUNIT has no QNTUNIT row is not found and
                ' is reported as not existing.
                .CommandText = " SELECT fSERVID, fSERVCODE, SERVICES.fCAPTION, fCPACODE " & _
                               ", fUNIT, QNTUNIT.fBRIEF AS fUNITBRIEF, QNTUNIT.fUNITID " & _
                               " , QNTUNIT.fCAPTION AS fUNITCAPTION, QNTUNIT.fFRACTION AS fUNITFRACTION " & _
                               ", fACC, fVAT, fEXPORTEDB2B, fFULLCAPTION, fBARCODE, SERVICES.fBODY, SERVICES.fTS  FROM SERVICES  " & _
                               "  INNER JOIN QNTUNIT           " & _
                               " ON (SERVICES.fUNIT = QNTUNIT.fCODE) " & _
                               " WHERE "

                ' The base text ends with WHERE, so exactly one of these cases must append a
                ' condition.
                Select Case mode
                    Case LoadingMode.ByServiceCode
                        .CommandText &= " fSERVCODE = @ServCode "
                        .Parameters.Add("@ServCode", SqlDbType.NVarChar, 20).Value = codeOrBarCode
                    Case LoadingMode.ByServiceId
                        .CommandText &= " fSERVID = @ServID "
                        .Parameters.Add("@ServID", SqlDbType.Int).Value = intServID
                    Case LoadingMode.ByBarCode
                        .CommandText &= " fBARCODE = @BarCode"
                        .Parameters.Add("BarCode", SqlDbType.NVarChar, 20).Value = codeOrBarCode
                End Select

                Using sdr = .ExecuteReader
                    ' Only the first row is read, so if several services share a bar code, the
                    ' first one returned is loaded.
                    If sdr.Read Then
                        ' These columns are read with typed getters and no null checks, so a NULL
                        ' in any of them raises an exception; fBODY is the only column tested with
                        ' IsDBNull.
                        Me.ServID = sdr.GetInt32(sdr.GetOrdinal("fSERVID"))
                        Me.ServCode = sdr.GetString(sdr.GetOrdinal("fSERVCODE"))
                        Me.Caption = sdr.GetString(sdr.GetOrdinal("fCAPTION"))
                        Me.Unit = sdr.GetString(sdr.GetOrdinal("fUNIT"))
                        Me.UnitID = sdr.GetInt16(sdr.GetOrdinal("fUNITID"))
                        Me.UnitCaption = sdr.GetString(sdr.GetOrdinal("fUNITCAPTION"))
                        Me.UnitBrief = sdr.GetString(sdr.GetOrdinal("fUNITBRIEF"))
                        Me.UnitFraction = sdr.GetBoolean(sdr.GetOrdinal("fUNITFRACTION"))
                        Me.CPACode = sdr.GetString(sdr.GetOrdinal("fCPACODE"))
                        Me.SyntAcc = sdr.GetString(sdr.GetOrdinal("fACC"))
                        Me.VAT = sdr.GetBoolean(sdr.GetOrdinal("fVAT"))
                        Me.FullCaption = sdr.GetString(sdr.GetOrdinal("fFULLCAPTION"))
                        Me.BarCode = sdr.GetString(sdr.GetOrdinal("fBARCODE"))
                        Me.ExportedToB2B = sdr.GetBoolean(sdr.GetOrdinal("fEXPORTEDB2B"))

                        ' Extension XML is applied only when a definition exists for "Service" and
                        ' the stored body is not NULL.
                        If Me.HasExtension AndAlso Not sdr.IsDBNull(sdr.GetOrdinal("fBODY")) Then
                            Me.Extension.LoadFromXML(sdr.GetString(sdr.GetOrdinal("fBODY")))
                        End If
                        ' Copies the 8-byte row version into TS, which later goes back as @TSI or
                        ' @TS so the procedures can detect rows changed by others.
                        sdr.GetBytes(sdr.GetOrdinal("fTS"), 0, Me.TS, 0, 8)
                    Else
                        If bWithRaiseError Then
                            Select Case mode
                                Case LoadingMode.ByServiceCode
                                    Throw New ASException(String.Format(Resources.Resources.ServiceNotExist, codeOrBarCode))
                                Case LoadingMode.ByServiceId
                                    Throw New ASException(String.Format(Resources.Resources.ServiceIDNotExist, CStr(intServID)))
                                Case LoadingMode.ByBarCode
                                    Throw New ASException(String.Format(Resources.Resources.ServiceBarCodeNotExist, codeOrBarCode))
                            End Select
                        End If
                        ' Reached only when bWithRaiseError is False, because every mode throws
                        ' otherwise.
                        bRes = False
                    End If
                End Using

                ' Prices are read after the reader is closed and only for a found row. Type "1"
                ' sets Price, "2" RetailPrice, and "3" CurrPrice with CurrCode. Other types are
                ' ignored, and a later row of the same type overwrites an earlier one.
                If bLoadPrices AndAlso bRes Then
                    Dim arr As New List(Of QuataVik.Accountant.BusinessObjects.Directories.PriceListsRow)
                    If BOS.CS.IsAloneOrAbsentPricesByDate(True, Me.ServID, arr) Then
                        For Each dpr In arr
                            If dpr.Type = "2" Then
                                Me.RetailPrice = dpr.Price
                            ElseIf dpr.Type = "1" Then
                                Me.Price = dpr.Price
                            ElseIf dpr.Type = "3" Then
                                Me.CurrPrice = dpr.Price
                                Me.CurrCode = dpr.CurrCode
                            End If
                        Next
                    End If
                End If
            End With
        End Using
        ' Marks the object as persisted, so Store will edit rather than insert.
        If bRes Then Me.StoredInDb = True
        Return bRes
    End Function

    ''' <summary>
    ''' Validates in a fixed order and throws on the first failure, with the offending field name as
    ''' the second argument. It then calls asp_editService or asp_addService and finally refreshes
    ''' TS, the log and the cache.
    ''' </summary>
    Public Overrides Sub Store(ByVal sr As QuataVik.Core.StoreRequest)
        Dim DocBody As Byte()
        Dim sBody As String
        MyBase.RemoveIllegalChars()

        ' The trimmed code is the one checked for duplicates and inserted.
        ServCode = ServCode.Trim()

        ' The duplicate check runs only for new services; the edit path never sends ServCode, so
        ' renaming goes through EditOnlyServCode.
        If Not StoredInDb Then
            If BOS.CS.ServiceExists(ServCode) Then
                Throw New ASException(String.Format(QuataVik.Core.Resources.RowWithCodeAlreadyExists, ServCode, Core.Resources.Service), "Code")
            End If
        End If

        If String.IsNullOrWhiteSpace(Caption) Then
            Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, QuataVik.Core.Resources.Name), "Caption")
        End If

        ' An empty unit is tolerated only in ConvertMode, in which case the empty string is still
        ' sent as @Unit.
        If String.IsNullOrWhiteSpace(Me.Unit) Then
            If Not BOS.ConvertMode Then
                Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, Resources.Resources.QntUnit), "Unit")

            End If
        Else
            If BOS.Cache.QntUnits.GetQntUnitByCode(Me.Unit, True) Is Nothing Then
                Throw New ASException(String.Format(Resources.Resources.ValueDoesNotExistInTheListWithName, Resources.Resources.QntUnit, Me.Unit, Core.Resources.MeasureUnits), "Unit")
            End If
        End If

        ' The account is optional, but if given it must exist and be a leaf; for example, a group
        ' account with sub-accounts is rejected with IncorrectAccInService.
        If Not String.IsNullOrWhiteSpace(SyntAcc) Then
            Dim _acc = BOS.Cache.Accounts.GetAccountByCode(SyntAcc, True)
            If _acc Is Nothing Then
                Throw New ASException(String.Format(Resources.Resources.ServicesAccNotExist, Me.ServCode.Trim(), Me.SyntAcc.Trim()), "SyntAcc")
            End If
            If Not _acc.Leaf Then
                Throw New ASException(String.Format(Resources.Resources.IncorrectAccInService, Me.ServCode.Trim(), Me.SyntAcc.Trim()), "SyntAcc")
            End If
        End If

        If Not String.IsNullOrWhiteSpace(CurrCode) Then
            If BOS.Cache.Currencies().GetCurrencyByCode(CurrCode, True) Is Nothing Then
                Throw New ASException(String.Format(Resources.Resources.ValueDoesNotExistInTheListWithName, Core.Resources.Currency, CurrCode, Core.Resources.Currencies), "CurrCode")
            End If
        End If
        ' Zero prices are allowed; only negative values fail.
        If Me.Price < 0 Then
            Throw New ASException(String.Format(QuataVik.Core.Resources.FieldValueNegative, Accountant.BusinessObjects.Resources.Resources.WholeSalePriceWithNCC, Me.Price), "Price")
        End If
        If Me.RetailPrice < 0 Then
            Throw New ASException(String.Format(QuataVik.Core.Resources.FieldValueNegative, Accountant.BusinessObjects.Resources.Resources.RetailSalePriceWithNCC, Me.RetailPrice), "RetailPrice")
        End If
        If Me.CurrPrice < 0 Then
            Throw New ASException(String.Format(QuataVik.Core.Resources.FieldValueNegative, Accountant.BusinessObjects.Resources.Resources.WholeSalePriceWithCurrency, Me.CurrPrice), "CurrPrice")
        End If
        ' A currency price needs a currency code: CurrPrice 5 with CurrCode "" throws, while
        ' CurrPrice 0 with no code passes.
        If Me.CurrPrice > 0 AndAlso String.IsNullOrWhiteSpace(Me.CurrCode) Then
            Throw New ASException(Resources.Resources.CurrencyNotSpecified, "CurrCode")
        End If
        ' Bar code validation is delegated to BarCodeExists with the current ServID, which is 0 on
        ' a new object unless set.
        BOS.CS.BarCodeExists(Me.BarCode, Me.ServID, False, "BarCode")

        ' Extension rules run last, after all built-in fields have passed.
        If Me.HasExtension Then
            Extension.ValidateAndCalculate(Me, BOS, sr)
        End If

        ' Left Nothing when there is no extension, so @BODY becomes DBNull.
        sBody = Nothing
        Using sc As New SqlCommand()
            With sc
                .Connection = Me.BOS.Connection()
                .CommandType = CommandType.StoredProcedure
                ' These parameters are shared by both the edit and insert procedures; the branch
                ' below adds the path-specific ones.
                .Parameters.Add("@Caption", SqlDbType.NVarChar, 200).Value = Caption
                .Parameters.Add("@FullCaption", SqlDbType.NVarChar, 255).Value = FullCaption
                .Parameters.Add("@Unit", SqlDbType.NChar, 3).Value = Unit
                .Parameters.Add("@CPACode", SqlDbType.NVarChar, 10).Value = CPACode
                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntAcc
                .Parameters.Add("@BarCode", SqlDbType.NVarChar, 20).Value = BarCode
                .Parameters.Add("@VAT", SqlDbType.Bit).Value = VAT
                If Me.HasExtension Then
                    sBody = Extension.ToXML()
                End If
                ' A blank or whitespace-only XML body is stored as NULL rather than as text.
                .Parameters.Add("@BODY", SqlDbType.NVarChar, 3000).Value = IIf(String.IsNullOrWhiteSpace(sBody), DBNull.Value, sBody)
                ' Edit path: @TSI carries the loaded version, and @RowCount 0 means the row was
                ' changed or removed since it was read, so the method throws before TS or prices
                ' are touched.
                If StoredInDb Then
                    .CommandText = "asp_editService"
                    .Parameters.Add("@ServID", SqlDbType.Int).Value = ServID
                    .Parameters.Add("@TSI", SqlDbType.VarBinary, 8).Value = TS
                    .Parameters.Add("@TSO", SqlDbType.VarBinary, 8).Direction = ParameterDirection.Output
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                    .ExecuteNonQuery()
                    If CInt(.Parameters("@RowCount").Value) = 0 Then
                        Throw New ASException(QuataVik.Core.Resources.RowChangedWhenEdited)
                    Else
                        ' DocBody holds the new row version; it is copied into TS only at the end,
                        ' after the log and cache updates.
                        DocBody = .Parameters("@TSO").Value
                    End If

                    ' Price lists are rewritten on single edits only, and only when
                    ' IsAloneOrAbsentPricesByDate returns True; group edits leave prices
                    ' untouched.
                    If Not sr.IsGroupEdited Then
                        Dim arrAloneOrAbsent As New List(Of QuataVik.Accountant.BusinessObjects.Directories.PriceListsRow)
                        If BOS.CS.IsAloneOrAbsentPricesByDate(True, Me.ServID, arrAloneOrAbsent) Then
                            BOS.CS.StorePrices(True, arrAloneOrAbsent, Me.ServID, Me.ServCode, Me.Price, Me.RetailPrice, Me.CurrCode, Me.CurrPrice)
                        End If
                    End If

                Else
                    ' Insert path: ServCode is sent only here, the B2B flag always starts False,
                    ' and @Status 2 is treated as a duplicate code.
                    .CommandText = "asp_addService"
                    .Parameters.Add("@ServCode", SqlDbType.NVarChar, 20).Value = ServCode
                    .Parameters.Add("@B2BExported", SqlDbType.Bit).Value = False
                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Direction = ParameterDirection.Output
                    .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                    .Parameters.Add("@ServID", SqlDbType.Int).Direction = ParameterDirection.Output
                    .ExecuteNonQuery()
                    If CInt(.Parameters("@Status").Value) = 2 Then
                        Throw New ASException(String.Format(QuataVik.Core.Resources.RowWithCodeAlreadyExists, ServCode, Core.Resources.Service))
                    Else
                        Me.ServID = CInt(.Parameters("@ServID").Value)
                        DocBody = .Parameters("@TS").Value
                    End If

                    ' A new service has no earlier price rows, so Nothing is passed instead of a
                    ' list.
                    BOS.CS.StorePrices(True, Nothing, Me.ServID, Me.ServCode, Me.Price, Me.RetailPrice, Me.CurrCode, Me.CurrPrice)
                End If
            End With
        End Using
        ' Logging uses ServID, so on insert it must follow the assignment from @ServID.
        MyBase.WriteToDirLog(sr, ServID, "")
        BOS.Cache.Services.UpdateTS()
        Me.TS = DocBody
        ' After the first successful insert, a second Store call on the same object takes the edit
        ' path.
        Me.StoredInDb = True
    End Sub

    ''' <summary>
    ''' Returns an unsaved copy that keeps the descriptive fields, but not ServCode, ServID, TS, the
    ''' unit details or ExportedToB2B. Storing it therefore inserts a new service and needs a code
    ''' set first.
    ''' </summary>
    Public Function Clone() As Service
        Dim s = New Service(Me.BOS)
        With s
            .Caption = Me.Caption
            .FullCaption = Me.FullCaption
            .Unit = Me.Unit
            .CPACode = Me.CPACode
            .SyntAcc = Me.SyntAcc
            .VAT = Me.VAT
            .BarCode = Me.BarCode

            ' Prices are re-read from the database by this ServID rather than copied from the
            ' in-memory fields, so price edits not yet stored are not carried over.
            Dim arrAloneOrAbsent As New List(Of QuataVik.Accountant.BusinessObjects.Directories.PriceListsRow)
            If Me.BOS.CS.IsAloneOrAbsentPricesByDate(True, Me.ServID, arrAloneOrAbsent) Then
                If arrAloneOrAbsent.Count > 0 Then
                    For Each dpr In arrAloneOrAbsent
                        If dpr.Type = "2" Then
                            .RetailPrice = dpr.Price
                        ElseIf dpr.Type = "1" Then
                            .Price = dpr.Price
                        ElseIf dpr.Type = "3" Then
                            .CurrPrice = dpr.Price
                            .CurrCode = dpr.CurrCode
                        End If
                    Next
                End If
            End If

            If Me.HasExtension Then
                ' The extension is cloned rather than shared, so edits to the copy do not affect
                ' this object.
                .Extension = Me.Extension.Clone()
            End If
        End With
        Return s
    End Function

    ''' <summary>
    ''' Maps the service onto a single exchange record, taking prices from the database the same way
    ''' InnerLoad does, and returns it as a one-element array.
    ''' </summary>
    Public Overrides Function PrepareToExport() As ExchangeBase()
        Dim s = New Exchange.Service
        With s
            .Code = ServCode
            .Name = Caption
            .LongName = FullCaption
            .Unit = Unit
            .CPACode = CPACode
            .VAT = VAT
            .BarCode = BarCode
            .Acc = SyntAcc
            Dim arrAloneOrAbsent As New List(Of QuataVik.Accountant.BusinessObjects.Directories.PriceListsRow)
            If Me.BOS.CS.IsAloneOrAbsentPricesByDate(True, Me.ServID, arrAloneOrAbsent) Then
                For Each dpr In arrAloneOrAbsent
                    If dpr.Type = "2" Then
                        .RetailPrice = dpr.Price
                    ElseIf dpr.Type = "1" Then
                        .Price = dpr.Price
                    ElseIf dpr.Type = "3" Then
                        .CurrencyPrice = dpr.Price
                        .CurrencyCode = dpr.CurrCode
                    End If
                Next
            End If


            If Me.HasExtension Then
                ' The extension is converted with a fixed namespace string.
                .Extension = Me.Extension.ToExchange("http://www.quatavik.am/Accountant/6.0")
            End If
        End With


        Return New ExchangeBase() {s}
    End Function

    ''' <summary>
    ''' Throws on the first usage found: in a material complect, then in received-service lists,
    ''' invoice lines, and complectation lines. Documents in the Deleted state are ignored; if no
    ''' usage is found, it returns normally.
    ''' </summary>
    Public Sub ValidateDelete()
        Dim _mtID As Integer = -1
        ' The ID of the complect's material comes back through _mtID and is used only to name the
        ' material's code in the message.
        If BOS.CS.ExistInMTCOMPLECTS(Me.ServID, False, _mtID) Then
            Dim mt = BOS.Cache.Materials.GetMaterialByID(_mtID, True)
            Throw New ASException(String.Format(Resources.Resources.ServiceInMTComplect, Me.ServCode, mt.MTCode))
        Else
            Using sc As New SqlCommand
                sc.Connection = BOS.Connection()
                sc.CommandTimeout = BOS.ReportQueryTimeout
                ' The Deleted state is inlined as a number; each query yields 1 or 0, which CShort
                ' turns into a usage test.
                sc.CommandText = " IF EXISTS(SELECT * FROM RECEIVEDSERVICELIST AS LIST " & _
                                           "             INNER JOIN DOCUMENTS AS D " & _
                                           "                     ON (LIST.fISN = D.fISN)" & _
                                           " WHERE LIST.fSERVID = @ServID " & _
                                           "   AND NOT D.fDOCSTATE = " & CByte(DocumentState.Deleted) & ") " & _
                                             " SELECT 1 ELSE SELECT 0 "
                ' @ServID is added once and reused by all three queries on this command.
                With sc.Parameters
                    .Add("@ServID", SqlDbType.Int).Value = Me.ServID
                End With
                If CShort(sc.ExecuteScalar) > 0 Then
                    Throw New ASException(String.Format(Resources.Resources.ExistTypeOfDocumentWithSpecifiedService, Me.ServCode, QuataVik.Core.Resources.BoughtServicesShort))
                End If

                sc.CommandText = " IF EXISTS(SELECT * FROM MTINVOICELIST AS LIST " & _
                                           "             INNER JOIN DOCUMENTS AS D " & _
                                           "                     ON (LIST.fISN = D.fISN)" & _
                                           " WHERE LIST.fITEMTYPE = @ItemType AND LIST.fITEMID = @ServID " & _
                                           "   AND NOT D.fDOCSTATE = " & CByte(DocumentState.Deleted) & ") " & _
                                             " SELECT 1 ELSE SELECT 0 "

                ' These lists hold several item types, so @ItemType limits the match to service
                ' rows; it is added here once, and the next query only resets its value.
                sc.Parameters.Add("@ItemType", SqlDbType.Char, 1).Value = CStr(InvoiceRowType.Services)
                If CShort(sc.ExecuteScalar) > 0 Then
                    Throw New ASException(String.Format(Resources.Resources.ExistTypeOfDocumentWithSpecifiedService, Me.ServCode, QuataVik.Core.Resources.Invoice))
                End If

                sc.CommandText = " IF EXISTS(SELECT * FROM MTCOMPLECTATIONLIST AS LIST " & _
                                           "             INNER JOIN DOCUMENTS AS D " & _
                                           "                     ON (LIST.fISN = D.fISN)" & _
                                           " WHERE LIST.fITEMTYPE = @ItemType AND LIST.fITEMID = @ServID " & _
                                           "   AND NOT D.fDOCSTATE = " & CByte(DocumentState.Deleted) & ") " & _
                                             " SELECT 1 ELSE SELECT 0 "
                sc.Parameters("@ItemType").Value = CStr(InvoiceRowType.Services)
                If CShort(sc.ExecuteScalar) > 0 Then
                    Throw New ASException(String.Format(Resources.Resources.ExistTypeOfDocumentWithSpecifiedService, Me.ServCode, Resources.Resources.DocMTComplectationShort))
                End If
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Runs inside a BOS transaction that is committed only if every step succeeds. It validates
    ''' usage, removes the price rows, and runs asp_deleteService with the current TS while the
    ''' RECEIVEDSERVICELIST foreign key is switched off.
    ''' </summary>
    Public Overrides Sub Delete(Optional ByVal isFullDelete As Boolean = False)
        BOS.BeginTrans()
        ValidateDelete()
        Using sc As New SqlCommand
            sc.Connection = BOS.Connection()
            With sc
                .Parameters.Add("@ServID", SqlDbType.Int).Value = Me.ServID
                .CommandText = "DELETE FROM SERVPRICELIST WHERE fSERVID = @ServID "
                .ExecuteNonQuery()

                .CommandText = "ALTER TABLE RECEIVEDSERVICELIST NOCHECK CONSTRAINT " & "FK_RECEIVEDSERVICELIST_fSERVID "
                .ExecuteNonQuery()
                ' Switches to the procedure while keeping the @ServID parameter already added for
                ' the price delete.
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_deleteService"
                .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = Me.TS
                .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                .ExecuteNonQuery()
                ' RowCount is read before the constraint is re-enabled and checked only
                ' afterwards, so a version mismatch is raised with the foreign key already checked
                ' again.
                Dim RowCount As Integer = CInt(.Parameters("@RowCount").Value)
                .CommandType = CommandType.Text
                .CommandText = "ALTER TABLE RECEIVEDSERVICELIST CHECK CONSTRAINT " & "FK_RECEIVEDSERVICELIST_fSERVID "
                .ExecuteNonQuery()


                If RowCount = 0 Then
                    Throw New ASException(QuataVik.Core.Resources.RowChangedWhenDeleted)
                End If
            End With
        End Using
        MyBase.Delete(True)
        MyBase.DeleteFromDirLog(ServID)
        BOS.Cache.Services.UpdateTS()
        BOS.CommitTrans()
    End Sub

    Public Sub EditOnlyServCode(ByVal NewServCode As String)
        Using sc As New SqlCommand()
            sc.Connection = BOS.Connection()
            sc.CommandType = CommandType.StoredProcedure
            sc.CommandText = "asp_EditOnlyServCode"
            With sc.Parameters
                .Add("@ServID", SqlDbType.Int).Value = Me.ServID
                .Add("@NewServCode", SqlDbType.NVarChar, 20).Value = NewServCode
                .Add("@TS", SqlDbType.VarBinary, 8).Value = Me.TS
                .Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                .Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                sc.ExecuteNonQuery()
                If CInt(.Item("@Status").Value) = 2 Then
                    Throw New ASException(String.Format(Core.Resources.RowWithCodeAlreadyExists, NewServCode, Core.Resources.Service))
                End If
                If CInt(.Item("@RowCount").Value) = 0 Then
                    Throw New ASException(QuataVik.Core.Resources.RowChangedWhenEdited)
                End If
            End With
            sc.CommandType = CommandType.Text
            ' The procedure returns no new version, so TS is re-read to keep later edits from
            ' failing the concurrency check.
            sc.CommandText = "SELECT fTS FROM SERVICES WHERE fSERVID = @ServID"
            Me.TS = CType(sc.ExecuteScalar(), Byte())
        End Using
        ' Logged before ServCode is replaced, so the entry records the old and new codes; for
        ' example, it would show the old code "S01" and the new code "S02".
        MyBase.WriteToDirLogInner(DirectoriesLogOp.EditedOnlyCodeOfDirectories, ServID, Core.Resources.OldCode & " - " & ServCode.Trim & ", " & Core.Resources.NewCode & " - " & NewServCode.Trim)

        BOS.Cache.Services.UpdateTS()
        Me.ServCode = NewServCode
    End Sub

    Public Sub EditB2BData(ByVal Value As Boolean)
        Using sc As New SqlCommand()
            With sc
                .Connection = Me.BOS.Connection()
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_EditServiceB2BData"
                .Parameters.Add("@ServID", SqlDbType.Int).Value = Me.ServID
                .Parameters.Add("@B2BExported", SqlDbType.Bit).Value = Value
                .Parameters.Add("@TSI", SqlDbType.VarBinary, 8).Value = TS
                .Parameters.Add("@TSO", SqlDbType.VarBinary, 8).Direction = ParameterDirection.Output
                .ExecuteNonQuery()
                Me.TS = .Parameters.Item("@TSO").Value
            End With
        End Using
        BOS.Cache.Services.UpdateTS()
    End Sub
End Class
