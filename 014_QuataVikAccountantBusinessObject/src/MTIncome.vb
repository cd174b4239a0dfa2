' Models an incoming-materials document: header fields plus a list of material rows (MTList), with
' each row carrying quantity, prices, VAT flag and account. The header goes into the document body
' through FillBody and ParseBody. Rows are read and written through the MTIncomeList stored
' procedures. Store validates the document, then posts each row to MTEngine or QWEngine depending
' on DocType, applying VAT adjustment and currency conversion, and finally rewrites the list rows.
' GenerateSystemEntries turns the same rows into accounting entries. PrepareToExport and the
' expense queries connect the document with the overhead-expense and import-declaration documents
' based on it.
Imports System.ComponentModel
Imports QuataVik.Core
Imports QuataVik.Core.PublicEnums
Imports QuataVik.Core.Resources
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports System.Data
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors.DXErrorProvider

Public Class MTIncome
    Inherits Document 'DocumentGrid
    ''' <summary>
    ''' Highest row id handed out so far. It is saved in and read from the body. In convert mode
    ''' ParseBody sets it to the row count.
    ''' </summary>
    Public Property MaxRowId As Integer
    Public Property Discount As Decimal = 0
    ''' <summary>
    ''' The national-currency value of an amount is computed everywhere as amount * CurrExChngRate /
    ''' CurrExChngBase. With rate 480 and base 1, an amount of 10.00 becomes 4800.00. The
    ''' constructor sets both to 1, which makes the conversion an identity.
    ''' </summary>
    Public Property CurrExChngRate As Decimal
    Public Property CurrExChngBase As Decimal
    Public Property Storage As String = ""
    Public Property PartnerCode As String = ""
    Public Property PartnerSyntAcc As String = ""
    Public Property PrePaymentSyntAcc As String = ""
    ''' <summary>
    ''' Declared VAT total of the document. Store checks it against rows flagged with VAT, and
    ''' GenerateSystemEntries posts it as a separate VAT entry.
    ''' </summary>
    Public Property SummVAT As Decimal
    Public Property Trust As String = ""
    Public Property Mediator As String = ""
    Public Property Machine As String = ""
    Public Property Chief As String = ""
    Public Property Allower As String = ""
    Public Property Response As String = ""
    ''' <summary>
    ''' When set, VAT is treated as part of the material cost rather than posted separately. Store,
    ''' GenerateSystemEntries and the cost-sum queries all branch on it together with VATType.
    ''' </summary>
    Public Property IncludeVATInCost As Boolean
    ''' <summary>
    ''' Income type code. The constructor defaults it to "1", and validation, convert-mode parsing
    ''' and the VAT entry all test specifically for "1".
    ''' </summary>
    Public Property MTIncomeType As String = ""
    ''' <summary>
    ''' Specification rows. Every posting, entry and export walks this list in order. Row order
    ''' matters because the last row (and the last VAT row) absorbs currency rounding differences.
    ''' </summary>
    Public Property MTList As List(Of MTIncomeSpecificationRow)

    ''' <summary>
    ''' Creates an empty, unsaved document. Guid.Empty tells the main constructor to skip loading.
    ''' Clone relies on this overload.
    ''' </summary>
    Public Sub New(bos As BusinessObjectsServer)
        Me.New(bos, Guid.Empty)
    End Sub

    ''' <summary>
    ''' Конструктор класса MTIncome.
    ''' </summary>
    ''' <param name="bos">Ссылка на объект BusinessObjectsServer.</param>
    Public Sub New(bos As BusinessObjectsServer, isn As Guid)
        MyBase.New(bos, True, "")
        ' Defaults are assigned before Load, so a loaded body overwrites them, while a new
        ' document keeps a rate and base of 1.
        CurrExChngRate = 1
        CurrExChngBase = 1
        MTIncomeType = "1"
        ' The default VAT type code depends on the configured localization. ParseBody or the
        ' caller can replace it afterwards.
        If SettingsHelper.Localization = Localizations.Armenia Then
            VATType = "1"
        Else
            VATType = "2"
        End If
        ' The list must exist before Load, which checks MTList.Count and appends rows read from
        ' the database.
        MTList = New List(Of MTIncomeSpecificationRow)
        If isn <> Guid.Empty Then Me.Load(isn)
        ' Must run after Load because it reads StoredInDb and IsDraftOrDeleted, which only reflect
        ' the loaded state then.
        ReloadCaches()
    End Sub

    ''' <summary>
    ''' Derives StateNewOrDraftOrDeleted: it is true when the document is not yet in the database or
    ''' is a draft or deleted. CheckDBCacheRelevance is set to the same value, and the row
    ''' validators receive it. For a stored, posted document, the material and account caches are
    ''' reloaded here instead.
    ''' </summary>
    Protected Sub ReloadCaches()
        StateNewOrDraftOrDeleted = Not StoredInDb OrElse IsDraftOrDeleted
        CheckDBCacheRelevance = StateNewOrDraftOrDeleted
        If Not CheckDBCacheRelevance Then
            BOS.Cache.Materials.ReloadIfNecessary()
            BOS.Cache.Accounts.ReloadIfNecessary()
        End If
    End Sub

    ''' <summary>
    ''' Extension fields for this document are looked up under the "MTIncome" key.
    ''' </summary>
    Protected Overrides Function GetExtensionDefinition() As QuataVik.Core.MetaData.DocumentExtensionDefinition
        Return BOS.MetaDataInfo.GetDocumentExtensionDefinition("MTIncome")
    End Function

    ''' <summary>
    ''' Writes the header under fixed body keys, which ParseBody reads back by the same names. Some
    ''' keys differ from the property names ("CurExChng", "CourseCount", "PartnerAcc", "Respons"),
    ''' so a renamed key breaks round-tripping of stored documents. VATType, CurrCode and the rows
    ''' are not written by this method; rows go through asp_addMTIncomeList in Store.
    ''' </summary>
    Protected Overrides Sub FillBody(bodyWriter As DocumentBodyWriter)
        CommonFillBody(bodyWriter)
        bodyWriter.WriteDecimal("CurExChng", Me.CurrExChngRate)
        bodyWriter.WriteDecimal("CourseCount", Me.CurrExChngBase)
        bodyWriter.WriteBoolean("IncludeVATInCost", Me.IncludeVATInCost)
        bodyWriter.WriteString("Storage", Me.Storage)
        bodyWriter.WriteString("PartnerAcc", Me.PartnerSyntAcc)
        bodyWriter.WriteString("PrePaymentAcc", Me.PrePaymentSyntAcc)
        bodyWriter.WriteDecimal("Discount", Me.Discount)
        bodyWriter.WriteDecimal("SummVAT", Me.SummVAT)
        bodyWriter.WriteString("Trust", Me.Trust)
        bodyWriter.WriteString("Mediator", Me.Mediator)
        bodyWriter.WriteString("Machine", Me.Machine)
        bodyWriter.WriteString("Chief", Me.Chief)
        bodyWriter.WriteString("Allower", Me.Allower)
        bodyWriter.WriteString("Respons", Me.Response)
        bodyWriter.WriteString("MTIncomeType", Me.MTIncomeType)
        bodyWriter.WriteInteger("MaxRowId", Me.MaxRowId)
    End Sub

    ''' <summary>
    ''' Reads back the keys written by FillBody. In convert mode it also pulls VATType, currency,
    ''' invoice, partner and the full row list from the body, because the conversion source keeps
    ''' them there.
    ''' </summary>
    Protected Overrides Sub ParseBody(bodyReader As DocumentBodyReader)
        CommonParseBody(bodyReader)
        With bodyReader
            Me.CurrExChngRate = .GetDecimal("CurExChng")
            Me.CurrExChngBase = .GetDecimal("CourseCount")
            Me.IncludeVATInCost = .GetBoolean("IncludeVATInCost")
            Me.Storage = .GetString("Storage")
            Me.PartnerSyntAcc = .GetString("PartnerAcc")
            Me.PrePaymentSyntAcc = .GetString("PrePaymentAcc")
            Me.Discount = .GetDecimal("Discount")
            Me.SummVAT = .GetDecimal("SummVAT")
            Me.Trust = .GetString("Trust")
            Me.Mediator = .GetString("Mediator")
            Me.Machine = .GetString("Machine")
            Me.Chief = .GetString("Chief")
            Me.Allower = .GetString("Allower")
            Me.Response = .GetString("Respons")
            Me.MTIncomeType = .GetString("MTIncomeType")
            Me.MaxRowId = .GetInteger("MaxRowId")
            If BOS.ConvertMode Then
                Me.VATType = .GetString("VATType")
                ' Remaps converted VAT codes. Because of the ElseIf, each value changes at most
                ' once: "2" becomes "3" and is not then turned into "4".
                If Me.VATType = "3" Then
                    Me.VATType = "4"
                ElseIf Me.VATType = "2" Then
                    Me.VATType = "3"
                End If
                ' A converted type-"1" document with no VAT type and zero SummVAT gets income type
                ' "4". One with no VAT type but a non-zero SummVAT keeps type "1" and gets VAT
                ' type "1".
                If Me.SummVAT = 0 AndAlso Me.VATType.Trim = "" AndAlso Me.MTIncomeType = "1" Then
                    Me.MTIncomeType = "4"
                ElseIf Me.VATType.Trim = "" AndAlso Me.MTIncomeType = "1" Then
                    Me.VATType = "1"
                End If
                Me.CurrCode = .GetString("CurCode")
                Me.ExportedType = .GetString("ExportedType")
                Me.InvoiceNumber = .GetString("InvNum")
                Me.InvoiceDate = .GetDate("InvDate")
                Me.PartnerName = .GetString("PartnerName")
                Me.PartnerCode = .GetString("Partner")
                ' Resolves PartnerID from the partner code just read. In convert mode this skips
                ' recomputing Summ.
                GettingIdentifiersFromCodes()
                ' The body list key depends on the document type ("MTLIST" or "QWLIST"). The
                ' factory creates each row bound to this document.
                Me.MTList = .GetList(Of MTIncomeSpecificationRow)(If(DocType = DocumentType.MTIncomeDoc, "MTLIST", "QWLIST"), Function() New MTIncomeSpecificationRow(Me))
                ' Renumbers converted rows so that RowNum and RowID both run 0..n-1, and MaxRowId
                ' ends at n. With 3 rows the ids are 0, 1 and 2, and MaxRowId is 3. The counter is
                ' a Short, so a list longer than 32767 rows raises an overflow. InitialCost and
                ' CostVAT are seeded from Cost, and every converted row is flagged with VAT.
                Dim rowNum As Short = 0
                For Each row As MTIncomeSpecificationRow In MTList
                    row.RowNum = rowNum
                    row.RowID = rowNum
                    rowNum += 1
                    If rowNum = MTList.Count Then Me.MaxRowId = rowNum
                    row.SyntAcc = row.SyntAcc.Trim()
                    row.InitialCost = row.Cost
                    row.CostVAT = row.Cost
                    row.VAT = True
                Next
            ElseIf BOS.UpgradeMode AndAlso BOS.CoreParams.DBVersion = 603 Then
                'При обработке старых баз неплохо бы сохранить валюту документа.
                Me.CurrCode = .GetString("CurCode")
            End If
        End With
    End Sub

    ''' <summary>
    ''' Refreshes PartnerCode from the current PartnerID.
    ''' </summary>
    Protected Overrides Sub GettingCodesFromIdentifiers()
        PartnerCode = modDocs.GetPartnerCodeFromPartnerID(BOS, PartnerID, Nothing)
    End Sub

    ''' <summary>
    ''' Refreshes PartnerID from PartnerCode. Outside convert mode it also recomputes the document
    ''' total from the rows.
    ''' </summary>
    Protected Overrides Sub GettingIdentifiersFromCodes()
        PartnerID = modDocs.GetPartnerIDFromPartnerCode(BOS, PartnerCode, Nothing)
        If Not BOS.ConvertMode Then Summ = CalcMTListSumm()
    End Sub

    ''' <summary>
    ''' Расчет суммы по списку материалов
    ''' </summary>
    Private Function CalcMTListSumm() As Decimal
        ' The function name serves as the accumulator. An empty list yields 0, and rows of 100.50
        ' and 20 yield 120.50.
        CalcMTListSumm = 0
        For Each row As MTIncomeSpecificationRow In MTList
            CalcMTListSumm += row.Summa
        Next
    End Function

    ''' <summary>
    ''' Загрузка документа из БД.
    ''' </summary>
    ''' <param name="mISN">ISN документа, который необходимо загрузить.</param>
    Public Overrides Sub Load(mISN As Guid)
        ' The base load runs first, and in convert mode it can already fill MTList through
        ' ParseBody. Rows are fetched from the database only if the list is still empty, so they
        ' are never added twice.
        MyBase.Load(mISN)
        If MTList.Count = 0 Then
            Dim row As MTIncomeSpecificationRow
            Using command = New SqlCommand()
                command.Connection = BOS.Connection()
                command.CommandType = CommandType.StoredProcedure
                command.CommandText = "asp_LoadMTIncomeList"
                With command
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mISN
                    Using reader = .ExecuteReader
                        With reader
                            ' Column ordinals are resolved once, before the loop, rather than for
                            ' every record.
                            Dim fMTID As Integer = .GetOrdinal("fMTID")
                            Dim fMTNAME As Integer = .GetOrdinal("fMTNAME")
                            Dim fFULLCAPTION As Integer = .GetOrdinal("fFULLCAPTION")
                            Dim fUNITBRIEF As Integer = .GetOrdinal("fUNITBRIEF")
                            Dim fINITIALCOST As Integer = .GetOrdinal("fINITIALCOST")
                            Dim fDISCOUNT As Integer = .GetOrdinal("fDISCOUNT")
                            Dim fCOST As Integer = .GetOrdinal("fCOST")
                            Dim fCOSTVAT As Integer = .GetOrdinal("fCOSTVAT")
                            Dim fVAT As Integer = .GetOrdinal("fVAT")
                            Dim fQUANTITY As Integer = .GetOrdinal("fQUANTITY")
                            Dim fSUMMA As Integer = .GetOrdinal("fSUMMA")
                            Dim fACC As Integer = .GetOrdinal("fACC")
                            Dim fROWID As Integer = .GetOrdinal("fROWID")
                            Dim fROWNUM As Integer = .GetOrdinal("fROWNUM")
                            Dim fMTCODE As Integer = .GetOrdinal("fMTCODE")
                            Dim fUNITFRACTION As Integer = .GetOrdinal("fUNITFRACTION")
                            ' Each record becomes one row, in the order the procedure returns
                            ' them. The typed getters throw on DBNull, so every column read here
                            ' must be non-null.
                            Do While .Read
                                row = New MTIncomeSpecificationRow(Me)
                                row.RowNum = .GetInt16(fROWNUM)
                                row.MTID = .GetInt32(fMTID)
                                row.MTName = .GetString(fMTNAME)
                                row.FullName = .GetString(fFULLCAPTION)
                                row.UnitBrief = .GetString(fUNITBRIEF)
                                row.InitialCost = .GetDecimal(fINITIALCOST)
                                row.Discount = .GetDecimal(fDISCOUNT)
                                row.Cost = .GetDecimal(fCOST)
                                row.CostVAT = .GetDecimal(fCOSTVAT)
                                row.VAT = .GetBoolean(fVAT)
                                row.Quantity = .GetDecimal(fQUANTITY)
                                row.Summa = .GetDecimal(fSUMMA)
                                row.SyntAcc = .GetString(fACC)
                                row.RowID = .GetInt32(fROWID)
                                row.MTCode = .GetString(fMTCODE)
                                row.UnitFraction = .GetBoolean(fUNITFRACTION)
                                MTList.Add(row)
                            Loop
                        End With
                    End Using
                End With
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Зпись документа в БД.
    ''' </summary>
    ''' <param name="sr">Структура с параметрами записи:
    ''' <para>1. Делать ли проверку на соответствие корректировки по базе последней проводке.
    ''' Установите True при документальных корректировках проводок, False - при редактировании реквизитов.</para>
    '''  <list type="ValidateKindForLastEntryEditingDB">
    '''   <item>True  - делать проверку.</item>
    '''   <item>False - не делать проверку. </item>
    '''  </list>
    ''' <para>2. Необходимость перегенерации системных проводок.</para> 
    '''  <list type="RegenerateEntries">
    '''   <item>True  - перегенерировать </item>
    '''   <item>False - не перегенерировать </item>
    '''  </list>
    ''' </param>
    Public Overrides Sub Store(sr As StoreRequest)
        ' Steps run in a fixed order: sanitize, initialise the engine, validate, resolve rows,
        ' optionally regenerate entries, let ProcessStoreMode end early, assign the order number,
        ' clear the stored list, reverse or post engine movements, write the rows, and only then
        ' call the base Store.
        Dim mISN As Guid
        Dim RowID, PartnerID As Integer
        Dim Cost, CostNCC, CostCurr, CostVATCurr, Summa As Decimal
        ' Running totals for foreign-currency posting. They let the last row, and the last VAT
        ' row, absorb rounding differences so per-row national amounts add up to the converted
        ' document total.
        Dim ListSumm As Decimal = 0
        Dim ListSummCurr As Decimal = 0
        Dim MTIncomeSumm As Decimal = 0
        Dim VATSumm, VATCostNCC As Decimal
        Dim VATSummTotalCurr As Decimal = 0
        Dim VATCostNCCTotal As Decimal = 0

        RemoveIllegalChars()

        ' The engine matching the document type is initialised before any of its DeleteTrans,
        ' CheckParamValues or posting calls below.
        If DocType = DocumentType.MTIncomeDoc Then
            MTEngine.Initialize()
        Else
            QWEngine.Initialize()
        End If

        ' A document with no rows can only be saved as a draft.
        If Not sr.MakeDraft AndAlso Me.MTList.Count = 0 Then
            Throw New ASException(String.Format(QuataVik.Core.Resources.NamedListIsEpmty, Accountant.BusinessObjects.Resources.Resources.MTLIST), "MTList")
        End If

        ' Business validation is skipped entirely in convert mode.
        If Not BOS.ConvertMode Then
            BOS.CS.CheckWorkingPeriod(DocDate, True, "Date")

            '<LegalChange_20200820>
            If Not sr.MakeDraft Then
                ' A storage is required only for MTIncomeDoc that is not a draft. A missing VAT
                ' type is rejected only when the income type is "1".
                If Me.DocType = DocumentType.MTIncomeDoc Then
                    If String.IsNullOrWhiteSpace(Me.Storage) Then Throw New ASException(QuataVik.Core.Resources.ValidateEmptyStorage, "Storage")

                    If Me.MTIncomeType = "1" AndAlso String.IsNullOrWhiteSpace(Me.VATType) Then
                        Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.VATcalctypeIsRequired, QuataVik.Core.Resources.AAH, Accountant.BusinessObjects.Resources.Resources.MTIncomeType, Accountant.BusinessObjects.Resources.Resources.FromSuplyerWithInvoice))
                    End If
                End If
                ' With VAT type "1" or "2" and SummVAT zero or negative, the save fails as soon as
                ' any row is flagged with VAT. If no row carries VAT, the check passes.
                If Me.VATType.Inlist("1", "2") AndAlso Me.SummVAT <= 0 Then
                    For Each row As MTIncomeSpecificationRow In Me.MTList
                        If row.VAT Then Throw New ASException(Accountant.BusinessObjects.Resources.Resources.ValidSummaVAT, "SummVAT")
                    Next
                End If
            End If
            '</LegalChange_20200820>

            If Not String.IsNullOrWhiteSpace(PartnerSyntAcc) Then
                ' A non-blank partner account must exist, be a leaf, and list the document
                ' currency in its CurrString. If the account has Ident set, a partner code is also
                ' required. A blank account skips all of these checks.
                Dim account = BOS.Cache.Accounts.GetAccountByCode(PartnerSyntAcc, True)
                If account Is Nothing Then Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.AccNotExist, PartnerSyntAcc.Trim), "PartnerSyntAcc")
                If account.Leaf = False Then Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.ErrEntEnAccIsAccumulate, PartnerSyntAcc.Trim), "PartnerSyntAcc")
                If account.CurrString.Contains(Me.CurrCode) = False Then Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.ErrEntEnAccHavntCurCode, PartnerSyntAcc.Trim, CurrCode), "PartnerSyntAcc")
                If account.Ident AndAlso String.IsNullOrWhiteSpace(PartnerCode) Then Throw New ASException(String.Format(QuataVik.Core.Resources.FieldIsEmpty, QuataVik.Core.Resources.Supplier), "PartnerCode")
            End If

            ' The document total is always rebuilt from the rows before saving.
            Summ = CalcMTListSumm()
        End If

        Dim structMT As MaterialsCacheRow
        Dim openTransMaterial As Material
        Dim unit As QntUnitsRow

        ' Material ids, unit fractions and row accounts are re-resolved only for documents that
        ' are new, draft or deleted. A posted stored document keeps the MTIDs it was loaded with.
        If Me.StateNewOrDraftOrDeleted Then
            BOS.Cache.Accounts.ReloadIfNecessary()
            BOS.Cache.Materials.ReloadIfNecessary()
            BOS.Cache.QntUnits.ReloadIfNecessary()
            structMT = Nothing
            openTransMaterial = New Material(BOS)
            For Each row As MTIncomeSpecificationRow In MTList
                ' structMT is tested for Nothing afterwards to decide whether UnitFraction is
                ' refreshed from the unit cache. The convert-mode branch treats an MTID of -1 as
                ' an unknown material code.
                row.MTID = modDocs.GetMaterialIdFromCode(BOS, row.MTCode, structMT, False)

                '<ConvertMode>
                If BOS.ConvertMode Then
                    If row.MTID = -1 Then
                        ' Unknown codes in convert mode create a new material. UnitFraction is
                        ' then taken from that material, and the materials cache is reloaded.
                        row.MTID = modDocs.GetNewMaterialDocument(BOS, row.MTCode, row.MTName, "", openTransMaterial)
                        row.UnitFraction = openTransMaterial.UnitFraction
                        BOS.Cache.Materials.ReloadIfNecessary()
                    End If
                Else
                    ' UnitFraction is copied from the material's unit. ValidateQuantity uses it to
                    ' reject fractional quantities.
                    If structMT IsNot Nothing Then
                        unit = BOS.Cache.QntUnits.GetQntUnitByCode(structMT.Unit, False)
                        If unit IsNot Nothing Then row.UnitFraction = unit.Fraction
                    End If
                    ' A non-blank row account must exist and be a leaf. A blank account is left to
                    ' the row's SyntAcc validator.
                    If Not String.IsNullOrWhiteSpace(row.SyntAcc) Then
                        Dim account = BOS.Cache.Accounts.GetAccountByCode(row.SyntAcc, False)
                        If account Is Nothing Then Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.AccNotExist, row.SyntAcc.Trim), "MTList")
                        If account.Leaf = False Then Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.ErrEntEnAccIsAccumulate, row.SyntAcc.Trim), "MTList")
                    End If
                End If
                '</ConvertMode>
            Next

            ' Row-level checks. The per-column validators for these rows are registered in
            ' MTIncomeSpecificationRow's shared constructor.
            If Not BOS.ConvertMode Then DocumentGridRow.ValidateList(MTList, Nothing, False)
        End If

        'Регенерация системных проводок.
        If sr.RegenerateEntries AndAlso ValidateOnRegenerateSystemEntries(sr) Then
            Dim entries = GenerateSystemEntries()
            SetNewEntryList()
            For Each entry As EntriesEngine.EntriesRow In entries
                AddNewEntry(entry)
            Next
        End If

        ' If ProcessStoreMode finishes the store, no engine movement, list row or base store
        ' happens here.
        If ProcessStoreMode(sr) Then Exit Sub
        If Not BOS.ConvertMode Then
            ' The order number is reassigned for a new document or when the date has changed.
            If Not StoredInDb OrElse Not (DocDate = OldDocDate) Then DocOrderNum = GetDocOrderNum()
        End If
        '<ConvertMode>
        If StoredInDb Then DeleteMTIncomeList()

        ' Turning a stored, posted document into a draft removes its engine transactions.
        If sr.MakeDraft AndAlso Not IsDraftOrDeleted AndAlso StoredInDb Then
            If DocType = DocumentType.MTIncomeDoc Then
                MTEngine.DeleteTrans(True)
            Else
                QWEngine.DeleteTrans(True)
            End If
        End If

        ' Index of the row that receives the VAT rounding correction. It stays 0 unless a VAT row
        ' is found under VAT type "1" or "2".
        Dim vatRowNumForSummCorrection = 0
        ' Publishing a document that is currently a draft or deleted. Every row is posted afresh,
        ' unlike the next branch, which only updates parties for an already stored document.
        If Not sr.MakeDraft AndAlso IsDraftOrDeleted Then
            If MTList.Count <> 0 Then
                If Not BOS.ConvertMode Then   '<ConvertMode/>
                    If DocType = DocumentType.MTIncomeDoc Then
                        PartnerID = modDocs.GetPartnerIDFromPartnerCode(BOS, PartnerCode, Nothing)

                        MTEngine.CheckParamValues(Storage, CurrCode)

                        Dim rowCount As Integer
                        Dim RowNum, i As Integer
                        '<LegalChange_20200820>
                        If Me.VATType = "1" OrElse Me.VATType = "2" Then
                            ' Scans backwards to find the last row flagged with VAT. By the time
                            ' that row is reached in the forward loop, all VAT totals are
                            ' complete.
                            For RowNum = MTList.Count - 1 To 0 Step -1
                                Dim row = MTList(RowNum)
                                If row.VAT Then
                                    vatRowNumForSummCorrection = RowNum
                                    Exit For
                                End If
                            Next
                        End If
                        '<LegalChange_20200820/>
                        rowCount = MTList.Count - 1
                        ' For each row: derive the VAT amount, adjust the sum and unit costs for
                        ' the VAT mode, convert to national currency with rounding correction,
                        ' then create the party and post the income.
                        For i = 0 To rowCount
                            Dim row = MTList(i)
                            mISN = ISN
                            RowID = row.RowID
                            Cost = row.Cost
                            row.CostVAT = Cost
                            Summa = row.Summa
                            If row.VAT Then
                                ' VAT amount for the row, computed from its Summa and the document
                                ' VAT type, rounded to 2 decimals.
                                VATSumm = BOS.CS.CalcVATAmountByType(row.Summa, VATType, 2)
                                ' VAT type "1" with VAT in cost: VAT is added to the sum, and the
                                ' unit cost is recomputed at 4 decimals. If VAT comes out as 200
                                ' on a sum of 1000 and quantity 3, the sum becomes 1200 and Cost
                                ' becomes 400.0000. VATSumm is zeroed because it now sits inside
                                ' the cost. A zero quantity would divide by zero here.
                                If IncludeVATInCost AndAlso VATType = "1" Then
                                    Summa += VATSumm
                                    Cost = (Summa / row.Quantity).RoundAs(4)
                                    row.CostVAT = Cost
                                    VATSumm = 0
                                    '<LegalChange_20200820>
                                ElseIf VATType = "2" Then
                                    If IncludeVATInCost Then
                                        VATSumm = 0
                                    Else
                                        Summa -= VATSumm
                                        row.CostVAT = (Summa / row.Quantity).RoundAs(4)
                                    End If
                                End If
                                '</LegalChange_20200820>
                            Else
                                VATSumm = 0
                            End If

                            ' Values in the national currency are passed through unconverted.
                            If CurrCode = BOS.NCC Then
                                CostNCC = Summa
                                CostCurr = Cost
                                CostVATCurr = row.CostVAT
                                VATCostNCC = VATSumm
                            Else
                                ' National amounts are rounded to 2 decimals, and unit prices to
                                ' 4.
                                CostNCC = (Summa * CurrExChngRate / CurrExChngBase).RoundAs(2)
                                CostCurr = (Cost * CurrExChngRate / CurrExChngBase).RoundAs(4)
                                CostVATCurr = (row.CostVAT * CurrExChngRate / CurrExChngBase).RoundAs(4)
                                ListSumm += CostNCC
                                ListSummCurr += Summa
                                If row.VAT Then
                                    VATCostNCC = (VATSumm * CurrExChngRate / CurrExChngBase).RoundAs(2)
                                    VATSummTotalCurr += VATSumm
                                    VATCostNCCTotal += VATCostNCC
                                Else
                                    VATCostNCC = 0
                                End If
                                ' The last row absorbs the rounding gap. Take rate 1.234, base 1
                                ' and two rows of 1.01: each converts to 1.25, so ListSumm is
                                ' 2.50, while 2.02 converts to 2.49. The last row therefore posts
                                ' 1.24.
                                If i = MTList.Count - 1 Then
                                    MTIncomeSumm = (ListSummCurr * CurrExChngRate / CurrExChngBase).RoundAs(2)
                                    CostNCC += MTIncomeSumm - ListSumm
                                End If
                                ' The last VAT row gets the same correction for VAT: the converted
                                ' total VAT minus the sum of the per-row converted VAT.
                                If i = vatRowNumForSummCorrection Then
                                    VATCostNCC += (VATSummTotalCurr * CurrExChngRate / CurrExChngBase).RoundAs(2) - VATCostNCCTotal
                                End If
                            End If
                            ' CostCurr and CostVATCurr hold the rate-converted unit prices here.
                            ' The row's RowID links the created party to its income movement.
                            MTEngine.CreateParty(row.MTID, DocDate, PartnerID, CostCurr, CostVATCurr, row.VAT, mISN, RowID, mISN, RowID)
                            MTEngine.Income(Storage, mISN, RowID, row.SyntAcc, CurrCode, row.MTID, row.Quantity, CostNCC, VATCostNCC, Summa, row.RowID,
                            PartnerID, "", "I", 0, 0, 0, False)

                        Next
                    Else
                        ' This branch casts Me to QWIncome, so it only works when the instance
                        ' actually is one. It reads Department and ResponsePersonCode from it.
                        PartnerID = modDocs.GetPartnerIDFromPartnerCode(BOS, PartnerCode, Nothing)
                        Dim TransQWIncome As QWIncome = Me
                        Dim ResponsePersonID As Integer = modDocs.GetEmployeeIDFromEmployeeCode(BOS, TransQWIncome.ResponsePersonCode, Nothing)
                        QWEngine.CheckParamValues(TransQWIncome.Department, CurrCode)
                        For Each row As MTIncomeSpecificationRow In MTList
                            mISN = ISN
                            RowID = row.RowID
                            Cost = row.Cost
                            row.CostVAT = Cost
                            Summa = row.Summa
                            ' Here the VAT adjustment is applied only to rows flagged with
                            ' VAT, and no separate VAT amount is passed on.
                            If IncludeVATInCost AndAlso VATType = "1" AndAlso row.VAT Then
                                Summa += BOS.CS.CalcVATAmountByType(row.Summa, VATType, 2)
                                Cost = (Summa / row.Quantity).RoundAs(4)
                                row.CostVAT = Cost
                            ElseIf Not IncludeVATInCost AndAlso VATType = "2" AndAlso row.VAT Then
                                Summa -= BOS.CS.CalcVATAmountByType(row.Summa, VATType, 2)
                                row.CostVAT = (Summa / row.Quantity).RoundAs(4)
                            End If
                            If CurrCode = BOS.NCC Then
                                CostNCC = Summa
                                CostCurr = Cost
                                CostVATCurr = row.CostVAT
                            Else
                                CostNCC = (Summa * CurrExChngRate / CurrExChngBase).RoundAs(2)
                                CostCurr = (Cost * CurrExChngRate / CurrExChngBase).RoundAs(4)
                                CostVATCurr = (row.CostVAT * CurrExChngRate / CurrExChngBase).RoundAs(4)
                                ListSumm += CostNCC
                                ListSummCurr += Summa
                                ' The last row is detected by reference, to apply the same
                                ' rounding correction as the other branch. There is no VAT
                                ' rounding pass here.
                                If row Is MTList(MTList.Count - 1) Then
                                    MTIncomeSumm = (ListSummCurr * CurrExChngRate / CurrExChngBase).RoundAs(2)
                                    CostNCC += MTIncomeSumm - ListSumm
                                End If
                            End If
                            QWEngine.CreateQWParty(row.MTID, DocDate, PartnerID, CostCurr, CostVATCurr, row.VAT, mISN, RowID, mISN, RowID, False, Guid.Empty)
                            QWEngine.QWIncome(TransQWIncome.Department, ResponsePersonID, mISN, RowID, CurrCode, row.MTID, row.Quantity, CostNCC, Summa, row.RowID,
                            PartnerID, "", "QWE")
                        Next
                    End If
                End If   '<ConvertMode/>
            End If
        ElseIf Not sr.MakeDraft AndAlso MTList.Count <> 0 Then
            If Not BOS.ConvertMode Then   '<ConvertMode/>
                If DocType = DocumentType.MTIncomeDoc Then
                    PartnerID = modDocs.GetPartnerIDFromPartnerCode(BOS, PartnerCode, Nothing)

                    MTEngine.CheckParamValues(Storage, CurrCode)

                    Dim rowCount As Integer
                    Dim RowNum, i As Integer
                    '<LegalChange_20200820>
                    If Me.VATType = "1" OrElse Me.VATType = "2" Then
                        For RowNum = MTList.Count - 1 To 0 Step -1
                            Dim row = MTList(RowNum)
                            If row.VAT Then
                                vatRowNumForSummCorrection = RowNum
                                Exit For
                            End If
                        Next
                    End If
                    '</LegalChange_20200820>
                    rowCount = MTList.Count - 1
                    For i = 0 To rowCount
                        Dim row = MTList(i)
                        mISN = ISN
                        RowID = row.RowID
                        ' Only a document not yet in the database posts full income here. A stored
                        ' one keeps its movements and just gets its partner updated.
                        If Not StoredInDb Then
                            Cost = row.Cost
                            row.CostVAT = Cost
                            Summa = row.Summa
                            If row.VAT Then
                                VATSumm = BOS.CS.CalcVATAmountByType(row.Summa, VATType, 2)
                                If IncludeVATInCost AndAlso VATType = "1" Then
                                    Summa += VATSumm
                                    Cost = (Summa / row.Quantity).RoundAs(4)
                                    row.CostVAT = Cost
                                    VATSumm = 0
                                    '<LegalChange_20200820>
                                ElseIf VATType = "2" Then
                                    If IncludeVATInCost Then
                                        VATSumm = 0
                                    Else
                                        Summa -= VATSumm
                                        row.CostVAT = (Summa / row.Quantity).RoundAs(4)
                                    End If
                                End If
                                '</LegalChange_20200820>
                            Else
                                VATSumm = 0
                            End If

                            If CurrCode = BOS.NCC Then
                                CostNCC = Summa
                                CostCurr = Cost
                                CostVATCurr = row.CostVAT
                                VATCostNCC = VATSumm
                            Else
                                CostNCC = (Summa * CurrExChngRate / CurrExChngBase).RoundAs(2)
                                CostCurr = (Cost * CurrExChngRate / CurrExChngBase).RoundAs(4)
                                CostVATCurr = (row.CostVAT * CurrExChngRate / CurrExChngBase).RoundAs(4)
                                ListSumm += CostNCC
                                ListSummCurr += Summa
                                If row.VAT Then
                                    VATCostNCC = (VATSumm * CurrExChngRate / CurrExChngBase).RoundAs(2)
                                    VATSummTotalCurr += VATSumm
                                    VATCostNCCTotal += VATCostNCC
                                Else
                                    VATCostNCC = 0
                                End If
                                If i = MTList.Count - 1 Then
                                    MTIncomeSumm = (ListSummCurr * CurrExChngRate / CurrExChngBase).RoundAs(2)
                                    CostNCC += MTIncomeSumm - ListSumm
                                End If
                                If i = vatRowNumForSummCorrection Then
                                    VATCostNCC += (VATSummTotalCurr * CurrExChngRate / CurrExChngBase).RoundAs(2) - VATCostNCCTotal
                                End If
                            End If
                            MTEngine.CreateParty(row.MTID, DocDate, PartnerID, CostCurr, CostVATCurr, row.VAT, mISN, RowID, mISN, RowID)
                            MTEngine.Income(Storage, mISN, RowID, row.SyntAcc, CurrCode, row.MTID, row.Quantity, CostNCC, VATCostNCC, Summa, row.RowID,
                            PartnerID, "", "I", 0, 0, 0, False)
                        Else
                            ' Rebinds the existing party of this row to the current PartnerID
                            ' instead of reposting it.
                            MTEngine.UpdateParty(PartnerID, row.RowID)
                        End If
                    Next
                    ' After the per-row updates, the stored document's MTHI rows are updated with
                    ' the partner as a whole.
                    If StoredInDb Then MTEngine.UpdateMTHIRows(PartnerID, "")
                Else
                    PartnerID = modDocs.GetPartnerIDFromPartnerCode(BOS, PartnerCode, Nothing)
                    ' Same cast precondition as the publishing branch: Me must be a QWIncome.
                    Dim TransQWIncome As QWIncome = Me
                    Dim ResponsePersonID As Integer = modDocs.GetEmployeeIDFromEmployeeCode(BOS, TransQWIncome.ResponsePersonCode, Nothing)
                    QWEngine.CheckParamValues(TransQWIncome.Department, CurrCode)
                    For Each row As MTIncomeSpecificationRow In MTList
                        mISN = ISN
                        RowID = row.RowID
                        If Not StoredInDb Then
                            Cost = row.Cost
                            row.CostVAT = Cost
                            Summa = row.Summa
                            If IncludeVATInCost AndAlso VATType = "1" AndAlso row.VAT Then
                                Summa += BOS.CS.CalcVATAmountByType(row.Summa, VATType, 2)
                                Cost = (Summa / row.Quantity).RoundAs(4)
                                row.CostVAT = Cost
                            ElseIf Not IncludeVATInCost AndAlso VATType = "2" AndAlso row.VAT Then
                                Summa -= BOS.CS.CalcVATAmountByType(row.Summa, VATType, 2)
                                row.CostVAT = (Summa / row.Quantity).RoundAs(4)
                            End If
                            If CurrCode = BOS.NCC Then
                                CostNCC = Summa
                                CostCurr = Cost
                                CostVATCurr = row.CostVAT
                            Else
                                CostNCC = (Summa * CurrExChngRate / CurrExChngBase).RoundAs(2)
                                CostCurr = (Cost * CurrExChngRate / CurrExChngBase).RoundAs(4)
                                CostVATCurr = (row.CostVAT * CurrExChngRate / CurrExChngBase).RoundAs(4)
                                ListSumm += CostNCC
                                ListSummCurr += Summa
                                If row Is MTList(MTList.Count - 1) Then
                                    MTIncomeSumm = (ListSummCurr * CurrExChngRate / CurrExChngBase).RoundAs(2)
                                    CostNCC += MTIncomeSumm - ListSumm
                                End If
                            End If
                            QWEngine.CreateQWParty(row.MTID, DocDate, PartnerID, CostCurr, CostVATCurr, row.VAT, mISN, RowID, mISN, RowID, False, Guid.Empty)
                            QWEngine.QWIncome(TransQWIncome.Department, ResponsePersonID, mISN, RowID, CurrCode, row.MTID, row.Quantity, CostNCC, Summa, row.RowID,
                            PartnerID, "", "QWE")
                        Else
                            ' Rebinds the existing QW party of this row to the current partner.
                            QWEngine.UpdateQWParty(PartnerID, row.RowID)
                        End If
                    Next
                    If StoredInDb Then QWEngine.UpdateQWHIRows(PartnerID, "")
                End If
            End If
        End If
        ' List rows are written with RowNum renumbered from 0 in list order, while RowID is kept
        ' as is. Old rows of a stored document were removed by DeleteMTIncomeList earlier.
        Dim rowNum1 As Short = 0   '<ConvertMode/>
        For Each row As MTIncomeSpecificationRow In MTList
            Using command = New SqlCommand()
                command.Connection = BOS.Connection()
                command.CommandType = CommandType.StoredProcedure
                command.CommandText = "asp_addMTIncomeList"
                With command.Parameters
                    .Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                    .Add("@MTID", SqlDbType.Int).Value = row.MTID
                    .Add("@RowNum", SqlDbType.SmallInt).Value = rowNum1
                    .Add("@InitialCost", SqlDbType.Money).Value = row.InitialCost
                    .Add("@Discount", SqlDbType.SmallMoney).Value = row.Discount
                    .Add("@Cost", SqlDbType.Money).Value = row.Cost
                    .Add("@CostVAT", SqlDbType.Money).Value = row.CostVAT
                    .Add("@VAT", SqlDbType.Bit).Value = row.VAT
                    .Add("@Quantity", SqlDbType.Money).Value = row.Quantity
                    .Add("@Summa", SqlDbType.Money).Value = row.Summa
                    .Add("@Acc", SqlDbType.NVarChar, 12).Value = row.SyntAcc
                    .Add("@CPACode", SqlDbType.NVarChar, 10).Value = row.CPACode
                    .Add("@RowID", SqlDbType.Int).Value = row.RowID
                End With
                rowNum1 += 1
                command.ExecuteNonQuery()
            End Using
        Next
        ' The base store runs last, after engine movements and list rows are in place.
        MyBase.Store(sr)
    End Sub

    ''' <summary>
    ''' Удаление документа из базы данных.
    ''' </summary>
    ''' <param name="IsFullDelete"></param>
    Public Overrides Sub Delete(Optional IsFullDelete As Boolean = False)
        ' Only a full delete removes the list rows. A normal delete leaves them in the database.
        If IsFullDelete Then DeleteMTIncomeList()
        MyBase.Delete(IsFullDelete)
    End Sub

    ''' <summary>
    ''' The clone is a new, unsaved document. It gets header fields and row copies but not the ISN,
    ''' number or stored state.
    ''' </summary>
    Friend Overrides Function Clone() As Document
        Dim clonedDoc As New MTIncome(BOS)
        CopyDoc(clonedDoc)
        Return clonedDoc
    End Function

    Protected Sub CopyDoc(clonedDoc As MTIncome)
        With clonedDoc
            .DocDate = DocDate
            .Storage = Storage
            .CurrCode = CurrCode
            .CurrExChngRate = CurrExChngRate
            .CurrExChngBase = CurrExChngBase
            .PartnerCode = PartnerCode
            .PartnerName = PartnerName
            .PartnerSyntAcc = PartnerSyntAcc
            .PrePaymentSyntAcc = PrePaymentSyntAcc
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2
            .InvoiceNumber = InvoiceNumber
            .InvoiceDate = InvoiceDate
            .Trust = Trust
            .Mediator = Mediator
            .Machine = Machine
            .Chief = Chief
            .Allower = Allower
            .Response = Response
            .MTIncomeType = MTIncomeType
            .VATType = VATType
            .IncludeVATInCost = IncludeVATInCost
            .Discount = Discount
            .SummVAT = SummVAT
            .Comment = Comment
            .MaxRowId = MaxRowId
            Dim newRow As MTIncomeSpecificationRow
            For Each row As MTIncomeSpecificationRow In MTList
                ' Each row copy is bound to the cloned document, not to this one.
                newRow = New MTIncomeSpecificationRow(clonedDoc)
                row.Clone(newRow)
                .MTList.Add(newRow)
            Next
            ' The extension is cloned only when this document has one.
            If HasExtension Then .Extension = Extension.Clone
            ' Stored entries are copied only when the parameter allows it, the entries were
            ' manually edited, and some exist. Each entry is re-cloned onto the new document.
            If BOS.Params.CopyDocumentEntries AndAlso
               EntryState = EntryStates.ManualEdited AndAlso GetStoredEntriesList.Count > 0 Then
                For Each storedEntry In GetStoredEntriesList
                    .AddNewEntry(storedEntry.Clone(clonedDoc))
                Next
            End If
        End With
    End Sub

    ''' <summary>
    ''' Removes every stored list row of this document by ISN.
    ''' </summary>
    Private Sub DeleteMTIncomeList()
        Using command = New SqlCommand()
            command.Connection = BOS.Connection()
            command.CommandType = CommandType.StoredProcedure
            command.CommandText = "asp_deleteMTIncomeList"
            With command.Parameters
                .Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
            End With
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Returns an array whose element 0 is this document in exchange form. It is followed by one
    ''' exchange document for each overhead-expense document based on it.
    ''' </summary>
    Public Overrides Function PrepareToExport() As Core.Exchange.ExchangeBase()
        Dim doc = New Exchange.MTIncome()
        With doc
            .DocumentNumber = Me.DocNum
            .PartnerName = Me.PartnerName
            .DocumentDate = Me.DocDate
            .Comment = Me.Comment
            .CurrencyCode = Me.CurrCode
            .CurrencyExchangeRate = Me.CurrExChngRate
            .CurrencyExchangeBase = Me.CurrExChngBase
            .Storage = Me.Storage
            .PartnerCode = Me.PartnerCode
            .PartnerAccount = Me.PartnerSyntAcc
            .PrePaymentAccount = Me.PrePaymentSyntAcc
            .AnalyticGroup1 = Me.AnalyticGroup1
            .AnalyticGroup2 = Me.AnalyticGroup2
            .InvoiceNumber = Me.InvoiceNumber
            .InvoiceDate = Me.InvoiceDate
            .Trust = Me.Trust
            .Mediator = Me.Mediator
            .Machine = Me.Machine
            .ChiefAccountant = Me.Chief
            .Allower = Me.Allower
            .Response = Me.Response
            .AmountVAT = Me.SummVAT
            .IncomeType = Me.MTIncomeType
            .VATType = Me.VATType
            .IncludeVATInCost = Me.IncludeVATInCost
            .DiscountPercent = Me.Discount
            .Specification = New List(Of Exchange.MTIncomeSpecificationRow)
            Dim row As Exchange.MTIncomeSpecificationRow
            For Each rowmt In Me.MTList
                row = New Exchange.MTIncomeSpecificationRow() With {
                    .Code = rowmt.MTCode,
                    .Quantity = rowmt.Quantity,
                    .InitialPrice = rowmt.InitialCost,
                    .Discount = rowmt.Discount,
                    .Price = rowmt.Cost,
                    .VAT = rowmt.VAT,
                    .Amount = rowmt.Summa,
                    .Account = rowmt.SyntAcc,
                    .RowID = rowmt.RowID
                }
                .Specification.Add(row)
            Next
            .ISN = Me.ISN.ToString
            .IsDraft = Me.IsDraftOrDeleted
            .IsDeleted = Me.IsDeleted
            .DocHasSystemEntries = (Me.EntryState).Inlist(EntryStates.ManualEdited, EntryStates.SystemGenerated_Processed)
            .ManualEntriesList = Me.GetManualEntriesList()
            If HasExtension Then .Extension = Extension.ToExchange("http://www.quatavik.am/Accountant/6.0")
        End With

        ' The array starts with one slot. ReDim Preserve to the expense count makes the upper
        ' bound equal that count: two expenses give length 3, filled at indexes 1 and 2.
        Dim expenceDocList(0) As Core.Exchange.ExchangeBase
        expenceDocList(0) = doc

        Dim ii = 0
        Dim exp_isn_list = Me.GetBasedOvExpenseISNList
        If exp_isn_list.Count <> 0 Then
            ReDim Preserve expenceDocList(exp_isn_list.Count)
            For Each exp_isn In exp_isn_list
                ii += 1
                ' Each based expense document is loaded from the database by its ISN before
                ' conversion.
                Dim ovDoc = New MTOverheadExp(Me.BOS, exp_isn)
                expenceDocList(ii) = FormExpenseDocForExport(ovDoc)
            Next
        End If

        Return expenceDocList

    End Function

    ''' <summary>
    ''' Returns the ISNs of overhead-expense documents whose base ISN is this document, in reader
    ''' order. The query forces the I_fBASEISN index, and the document type is concatenated as a
    ''' number.
    ''' </summary>
    Friend Function GetBasedOvExpenseISNList() As List(Of Guid)
        Dim basedDocList As New List(Of Guid)
        Using command = New SqlCommand
            command.Connection = BOS.Connection
            command.CommandText = " SELECT fISN " &
                "FROM DOCUMENTS WITH (INDEX = I_fBASEISN) " &
                " WHERE fBASEISN = @BaseISN" &
                " AND fDOCTYPE = " & DocumentType.MTOverheadExpDoc

            With command.Parameters
                .Add("@BaseISN", SqlDbType.UniqueIdentifier).Value = ISN
            End With

            Using reader = command.ExecuteReader
                While reader.Read
                    basedDocList.Add(reader.GetGuid(0))
                End While
            End Using
        End Using
        Return basedDocList
    End Function

    ''' <summary>
    ''' Maps a loaded overhead-expense document to its exchange form. BaseISN points back to this
    ''' income document.
    ''' </summary>
    Friend Function FormExpenseDocForExport(OvExpDoc As MTOverheadExp) As Exchange.MTOverheadExpense
        Dim doc = New Exchange.MTOverheadExpense()
        With doc
            .DocumentNumber = OvExpDoc.DocNum
            .DocumentDate = OvExpDoc.DocDate
            .CurrencyCode = OvExpDoc.CurrCode
            .CurrencyExchangeRate = OvExpDoc.CurrExChngRate
            .CurrencyExchangeBase = OvExpDoc.CurrExChngBase
            .SupplierCode = OvExpDoc.SupplierCode
            .SupplierSyntAccount = OvExpDoc.SupplierSyntAcc
            .PrePaymentAccount = OvExpDoc.PrePaymentSyntAcc
            .VATSyntAccount = OvExpDoc.VATSyntAcc
            ' The analytic groups are taken from this income document, not from the expense
            ' document.
            .AnalyticGroup1 = Me.AnalyticGroup1
            .AnalyticGroup2 = Me.AnalyticGroup2
            .InvoiceNumber = OvExpDoc.InvoiceNumber
            .InvoiceDate = OvExpDoc.InvoiceDate
            .Comment = OvExpDoc.Comment

            .OverheadExpenseType = OvExpDoc.OverheadExpType
            .VATType = OvExpDoc.VATType
            .IncludeVATInCost = OvExpDoc.IncludeVATInCost
            .AmountVAT = OvExpDoc.SummVAT
            .Storage = OvExpDoc.Storage
            .DistrType = OvExpDoc.DistrType
            .DistrSumBy = OvExpDoc.DistrSumBy
            .Amount = OvExpDoc.Summ
            .AllowMTListEdit = OvExpDoc.AllowMTListEdit
            ' Exported expenses are always marked so that numeration is not refreshed.
            .RefreshNumeration = False
            .Specification = New List(Of Exchange.MTOverheadExpenseSpecificationRow)
            Dim Row As Exchange.MTOverheadExpenseSpecificationRow
            For Each rowmt In OvExpDoc.MTList
                Row = New Exchange.MTOverheadExpenseSpecificationRow() With {
                    .MTCode = rowmt.MTCode,
                    .Quantity = rowmt.Quantity,
                    .Amount = rowmt.Summa,
                    .DistributedAmount = rowmt.DistributedSumma,
                    .Account = rowmt.SyntAcc,
                    .IncludeInDistribution = rowmt.Include,
                    .Coeff = rowmt.Coeff,
                    .RowID = rowmt.RowID
                }
                .Specification.Add(Row)
            Next
            .BaseISN = Me.ISN.ToString
            .IsDraft = OvExpDoc.IsDraftOrDeleted
            .IsDeleted = OvExpDoc.IsDeleted
            .DocHasSystemEntries = (OvExpDoc.EntryState).Inlist(EntryStates.ManualEdited, EntryStates.SystemGenerated_Processed)
            .ManualEntriesList = OvExpDoc.GetManualEntriesList()
        End With
        Return doc
    End Function

#Region "EntriesGenerateCode"

    ''' <summary>
    ''' Метод, осуществляющий генерацию системных записей.
    ''' </summary>
    ''' <returns>Список системных записей</returns>
    Public Overrides Function GenerateSystemEntries() As List(Of EntriesEngine.EntriesRow)
        ' Builds one entry per row (row account debit, partner account credit), then an optional
        ' VAT entry. Each group is compacted separately, and the VAT entries are appended after
        ' the material ones. Finally an optional prepayment netting entry is added. Debits are in
        ' national currency; credits are in the document currency.
        Dim entriesList = New List(Of EntriesEngine.EntriesRow)()
        Dim entriesListForVAT = New List(Of EntriesEngine.EntriesRow)()
        Dim part As AccountsCacheRow
        Dim cost As Decimal = 0
        Dim costCurr As Decimal = 0
        Dim sumCostNcc As Decimal = 0
        Dim sumCostCurr As Decimal = 0
        Dim totalVatCurr As Decimal = 0
        ' The VAT debit account comes from the database parameters.
        Dim vatAccount As String = BOS.Params.DbVATAccount.Trim()
        Dim analytic1CodeDb As String = ""
        Dim analytic2CodeDb As String = ""
        Dim analytic1CodeCr As String = ""
        Dim analytic2CodeCr As String = ""
        Dim partCodeCr As String = ""
        Dim analytic1CodeDbVAT As String = ""
        Dim analytic2CodeDbVAT As String = ""
        Dim partCodeDbVAT As String = ""
        Dim analytic1CodePrePay As String = ""
        Dim analytic2CodePrePay As String = ""
        Dim partCodePrePay As String = ""

        ' No rows means no entries at all, including no VAT or prepayment entry.
        If MTList.Count = 0 Then Return entriesList
        BOS.Cache.Accounts.ReloadIfNecessary()

        ' Credit-side partner and analytic codes are filled only when the partner account exists
        ' and has the matching Ident or Analytic flag. Otherwise they stay blank.
        part = BOS.Cache.Accounts.GetAccountByCode(PartnerSyntAcc.Trim, False)
        If Not part Is Nothing Then
            If part.Ident Then partCodeCr = PartnerCode.Trim
            If part.Analytic1 Then analytic1CodeCr = AnalyticGroup1.Trim
            If part.Analytic2 Then analytic2CodeCr = AnalyticGroup2.Trim
        End If

        part = BOS.Cache.Accounts.GetAccountByCode(vatAccount, False)
        If Not part Is Nothing Then
            If part.Ident Then partCodeDbVAT = PartnerCode.Trim
            If part.Analytic1 Then analytic1CodeDbVAT = AnalyticGroup1.Trim
            If part.Analytic2 Then analytic2CodeDbVAT = AnalyticGroup2.Trim
        End If

        ' Row cost follows the same VAT rules as Store. VAT type "1" with VAT in cost adds VAT,
        ' VAT type "2" without it subtracts VAT, and any other case uses Summa unchanged.
        For Each row As MTIncomeSpecificationRow In MTList
            If IncludeVATInCost AndAlso VATType = "1" AndAlso row.VAT Then
                cost = row.Summa + BOS.CS.CalcVATAmountByType(row.Summa, VATType, 2)
            ElseIf Not IncludeVATInCost AndAlso VATType = "2" AndAlso row.VAT Then
                cost = row.Summa - BOS.CS.CalcVATAmountByType(row.Summa, VATType, 2)
            Else
                cost = row.Summa
            End If
            ' Running totals in both currencies are kept for the rounding correction and for
            ' capping the prepayment entry.
            costCurr = (cost * CurrExChngRate / CurrExChngBase).RoundAs(2)
            sumCostNcc += costCurr
            sumCostCurr += cost
            ' Computed only on the last row: the converted grand total minus the sum of per-row
            ' converted amounts. With rows of 1.01 and 1.01 at rate 1.234 it is 2.49 - 2.50 =
            ' -0.01, so the last entry's SummNCC is 1.24. Earlier rows add 0.
            If row Is MTList(MTList.Count - 1) Then
                totalVatCurr = (sumCostCurr * CurrExChngRate / CurrExChngBase).RoundAs(2) - sumCostNcc
            End If
            ' If a row account is not found in the cache, the debit analytic codes keep the
            ' previous row's values.
            part = BOS.Cache.Accounts.GetAccountByCode(row.SyntAcc.Trim, False)
            If Not part Is Nothing Then
                analytic1CodeDb = If(part.Analytic1, AnalyticGroup1.Trim, "")
                analytic2CodeDb = If(part.Analytic2, AnalyticGroup2.Trim, "")
            End If

            entriesList.Add(New EntriesEngine.EntriesRow(Me) With
                            {.SyntAccountCodeDb = row.SyntAcc.Trim,
                             .PartCodeDb = "",
                             .Analytic1CodeDb = analytic1CodeDb,
                             .Analytic2CodeDb = analytic2CodeDb,
                             .CurrCodeDb = BOS.NCC,
                             .SyntAccountCodeCr = PartnerSyntAcc.Trim,
                             .PartCodeCr = partCodeCr,
                             .Analytic1CodeCr = analytic1CodeCr,
                             .Analytic2CodeCr = analytic2CodeCr,
                             .CurrCodeCr = CurrCode,
                             .SummNCC = costCurr + totalVatCurr,
                             .SummCurr = cost,
                             .Comment = Comment,
                             .Op = "M",
                             .IsSystemGenerated = True
                            })
        Next

        ' The VAT entry is generated only for income type "1", VAT not in cost, VAT type "1" or
        ' "2", and a positive SummVAT.
        If MTIncomeType = "1" AndAlso Not IncludeVATInCost AndAlso VATType.Inlist("1", "2") AndAlso SummVAT > 0 Then
            cost = SummVAT
            costCurr = (cost * CurrExChngRate / CurrExChngBase).RoundAs(2)
            ' VAT is added to the running totals, so the prepayment cap below covers VAT as well.
            sumCostCurr += cost
            sumCostNcc += costCurr

            entriesListForVAT.Add(New EntriesEngine.EntriesRow(Me) With
                                        {.SyntAccountCodeDb = vatAccount,
                                         .PartCodeDb = partCodeDbVAT,
                                         .Analytic1CodeDb = analytic1CodeDbVAT,
                                         .Analytic2CodeDb = analytic2CodeDbVAT,
                                         .CurrCodeDb = BOS.NCC,
                                         .SyntAccountCodeCr = PartnerSyntAcc.Trim,
                                         .PartCodeCr = partCodeCr,
                                         .Analytic1CodeCr = analytic1CodeCr,
                                         .Analytic2CodeCr = analytic2CodeCr,
                                         .CurrCodeCr = CurrCode,
                                         .SummNCC = costCurr,
                                         .SummCurr = cost,
                                         .Comment = Comment,
                                         .Op = "M",
                                         .IsSystemGenerated = True
                                        })
        End If

        ' Compacting the lists separately keeps VAT entries apart from material entries.
        modDocs.CompactEntries(entriesList)
        modDocs.CompactEntries(entriesListForVAT)

        For Each vatEntry In entriesListForVAT
            entriesList.Add(vatEntry)
        Next


        ' Prepayment netting happens only when both accounts are set and differ.
        If Not String.IsNullOrWhiteSpace(PartnerSyntAcc) AndAlso
           Not String.IsNullOrWhiteSpace(PrePaymentSyntAcc) AndAlso
           Not PartnerSyntAcc = PrePaymentSyntAcc Then

            part = BOS.Cache.Accounts.GetAccountByCode(PrePaymentSyntAcc.Trim, False)
            If Not part Is Nothing Then
                If part.Ident Then partCodePrePay = PartnerCode.Trim
                If part.Analytic1 Then analytic1CodePrePay = AnalyticGroup1.Trim
                If part.Analytic2 Then analytic2CodePrePay = AnalyticGroup2.Trim
            End If
            ' A stored posted document uses the netting variant, which also takes this document's
            ' ISN. Otherwise the plain remainder lookup is used. In both cases cost and costCurr
            ' are reused as the remainder values, and the test below reads cost after the call.
            If StoredInDb AndAlso Not IsDraftOrDeleted Then
                If Not part Is Nothing AndAlso part.Ident AndAlso Not String.IsNullOrWhiteSpace(PartnerCode) Then
                    ' Получаем PartID партнера из документа
                    Dim tmpPart As PartnersCacheRow = BOS.Cache.Partners.GetPartnerByCode(PartnerCode, True)
                    If Not tmpPart Is Nothing Then
                        BOS.CS.GetRemByPartAndAnalyticsForAccNetting(PrePaymentSyntAcc, tmpPart.PartID, analytic1CodePrePay,
                                                                     analytic2CodePrePay, CurrCode, DocDate, Me.ISN, cost, costCurr)
                    Else
                        BOS.CS.GetRemByPartAndAnalyticsForAccNetting(PrePaymentSyntAcc, -1, analytic1CodePrePay,
                                                                     analytic2CodePrePay, CurrCode, DocDate, Me.ISN, cost, costCurr)
                    End If
                Else
                    BOS.CS.GetRemByPartAndAnalyticsForAccNetting(PrePaymentSyntAcc, -1, analytic1CodePrePay,
                                                                     analytic2CodePrePay, CurrCode, DocDate, Me.ISN, cost, costCurr)
                End If

            Else
                If Not part Is Nothing AndAlso part.Ident AndAlso Not String.IsNullOrWhiteSpace(PartnerCode) Then
                    ' Получаем PartID партнера из документа
                    Dim tmpPart As PartnersCacheRow = BOS.Cache.Partners.GetPartnerByCode(PartnerCode, True)
                    If Not tmpPart Is Nothing Then
                        BOS.CS.GetRemByPartAndAnalytics(PrePaymentSyntAcc, tmpPart.PartID, analytic1CodePrePay,
                                                        analytic2CodePrePay, CurrCode, DocDate, cost, costCurr)
                    Else
                        BOS.CS.GetRemByPartAndAnalytics(PrePaymentSyntAcc, -1, analytic1CodePrePay,
                                                        analytic2CodePrePay, CurrCode, DocDate, cost, costCurr)
                    End If
                Else
                    BOS.CS.GetRemByPartAndAnalytics(PrePaymentSyntAcc, -1, analytic1CodePrePay,
                                                    analytic2CodePrePay, CurrCode, DocDate, cost, costCurr)
                End If
            End If

            ' Only a positive remainder is netted, and it is capped at the document total. With a
            ' remainder of 300 against a total of 1000, 300 is netted. With 1500, the full 1000 is
            ' netted, and the national amount becomes sumCostNcc plus the rounding gap.
            If cost > 0 Then
                entriesList.Add(New EntriesEngine.EntriesRow(Me) With
                                {.SyntAccountCodeDb = PartnerSyntAcc.Trim,
                                 .Analytic1CodeDb = analytic1CodeCr,
                                 .Analytic2CodeDb = analytic2CodeCr,
                                 .PartCodeDb = partCodeCr,
                                 .CurrCodeDb = CurrCode,
                                 .SyntAccountCodeCr = PrePaymentSyntAcc.Trim,
                                 .PartCodeCr = partCodePrePay,
                                 .Analytic1CodeCr = analytic1CodePrePay,
                                 .Analytic2CodeCr = analytic2CodePrePay,
                                 .CurrCodeCr = CurrCode,
                                 .SummNCC = If(Math.Abs(cost) < sumCostCurr, Math.Abs((cost * CurrExChngRate / CurrExChngBase).RoundAs(2)), sumCostNcc + totalVatCurr),
                                 .SummCurr = If(Math.Abs(cost) < sumCostCurr, Math.Abs(cost), sumCostCurr),
                                 .Comment = Comment,
                                 .Op = "M",
                                 .IsSystemGenerated = True
                                })
            End If
        End If

        Return entriesList
    End Function
#End Region

#Region "Validation"
    ''' <summary>
    ''' Throws on the first pair of distinct rows with the same trimmed code, the same Cost and the
    ''' same trimmed account. Every row is compared with every other, and rows are compared by
    ''' reference so a row never matches itself.
    ''' </summary>
    Protected Overridable Sub ValidateRepeatedRows()
        Dim code As String
        Dim cost As Decimal
        Dim acc As String
        For Each row As MTIncomeSpecificationRow In MTList
            code = row.MTCode.Trim
            cost = row.Cost
            acc = row.SyntAcc.Trim
            For Each secondRow In MTList
                If Not row Is secondRow AndAlso
                   code = secondRow.MTCode.Trim AndAlso
                   cost = secondRow.Cost AndAlso
                   acc = secondRow.SyntAcc.Trim Then
                    Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.ValidMtIncomeAccAndPrice, code, cost.ToString, acc), "MTList")
                End If
            Next
        Next
    End Sub
#End Region

#Region "Expense Documents"

    ''' <summary>
    ''' Lists saved documents that use the given ISN as their base, or that are listed in
    ''' MTIMPORTDECLARATIONLIST under it, restricted to the doc types given to CreateListCondition.
    ''' Results are ordered by date, order number, type and number. The ISN parameter is used, not
    ''' the document's own ISN.
    ''' </summary>
    Public Function GetListOfExpenses(ISN As Guid) As BindingList(Of ExpensesDocRow)

        Dim result = New BindingList(Of ExpensesDocRow)()

        Using command = New SqlCommand()

            With command
                .Connection = BOS.Connection()
                ' Uses the report timeout rather than the default command timeout.
                .CommandTimeout = BOS.ReportQueryTimeout
                .CommandText = " SELECT D.fISN, D.fDATE, D.fDOCNUM, D.fDOCTYPE, D.fCUR, D.fSUMM, D.fCOMMENT " _
              & " , IsNull(P.fPARTCODE, '') AS fPARTCODE, IsNull(P.fCAPTION, '') AS fPARTCAPTION " _
              & " , dbo.asf_GetRekvValue(D.fBODY, 'CUREXCHNG') AS fCUREXCHNG " _
              & " , dbo.asf_GetRekvValue(D.fBODY, 'COURSECOUNT') AS fCOURSECOUNT " _
              & " , dbo.asf_GetRekvValue(D.fBODY, 'DISTRTYPE') AS fDISTRTYPE " _
              & " , dbo.asf_GetRekvValue(D.fBODY, 'DISTRSUMBY') AS fDISTRSUMBY " _
              & " FROM DOCUMENTS AS D " _
              & " LEFT OUTER JOIN PARTNERS AS P " _
              & "              ON D.fPARTID = P.fPARTID " _
              & " WHERE (D.fBASEISN = @BaseISN OR D.fISN IN ( " _
              & "     SELECT fISN " _
              & "     FROM MTIMPORTDECLARATIONLIST " _
              & "     WHERE fBASEISN = @BaseISN " _
              & " )) AND D.fDOCSTATE = " & DocumentState.Saved _
              & " " & StringExtension.CreateListCondition("+ " & DocumentType.MTOverheadExpDoc & " " & DocumentType.ReceivedServiceDoc, "D.fDOCTYPE", " ", True) _
              & " ORDER BY D.fDATE, D.fORDERNUM, D.fDOCTYPE, D.fDOCNUM "

                .Parameters.Add("@BaseISN", SqlDbType.UniqueIdentifier).Value = ISN
            End With

            Using reader = command.ExecuteReader
                Dim strVal As String
                With reader
                    Dim fISN As Integer = .GetOrdinal("fISN")
                    Dim fDATE As Integer = .GetOrdinal("fDATE")
                    Dim fDOCNUM As Integer = .GetOrdinal("fDOCNUM")
                    Dim fDOCTYPE As Integer = .GetOrdinal("fDOCTYPE")
                    Dim fCUR As Integer = .GetOrdinal("fCUR")
                    Dim fSUMM As Integer = .GetOrdinal("fSUMM")
                    Dim fCOMMENT As Integer = .GetOrdinal("fCOMMENT")
                    Dim fPARTCODE As Integer = .GetOrdinal("fPARTCODE")
                    Dim fPARTCAPTION As Integer = .GetOrdinal("fPARTCAPTION")
                    Dim fCUREXCHNG As Integer = .GetOrdinal("fCUREXCHNG")
                    Dim fCOURSECOUNT As Integer = .GetOrdinal("fCOURSECOUNT")
                    Dim fDISTRTYPE As Integer = .GetOrdinal("fDISTRTYPE")
                    Dim fDISTRSUMBY As Integer = .GetOrdinal("fDISTRSUMBY")

                    Do While .Read
                        Dim row = New ExpensesDocRow()
                        With row
                            .ISN = reader.GetGuid(fISN)
                            .DocDate = reader.GetDateTime(fDATE)
                            .DocNum = reader.GetString(fDOCNUM)
                            .fDocType = reader.GetByte(fDOCTYPE)
                            ' Both the raw type byte and its decoded text are kept.
                            ' GetRowIDCostSumsDictionary tests the raw value.
                            .DocType = modDocs.DecodeDocType(.fDocType, False)
                            .CurrCode = reader.GetString(fCUR)
                            .Summa = reader.GetDecimal(fSUMM)
                            .Comment = reader.GetString(fCOMMENT)
                            .PartCode = reader.GetString(fPARTCODE)
                            .PartCaption = reader.GetString(fPARTCAPTION)
                            ' Rate and base come from the body as text. Blank values keep the row
                            ' defaults of 1, and CType parses the text with the current culture.
                            strVal = reader.GetString(fCUREXCHNG)
                            If Not String.IsNullOrWhiteSpace(strVal) Then .CurrExChngRate = CType(strVal, Decimal)
                            strVal = reader.GetString(fCOURSECOUNT)
                            If Not String.IsNullOrWhiteSpace(strVal) Then .CurrExChngBase = CType(strVal, Decimal)
                            .DistrType = reader.GetString(fDISTRTYPE)
                            .DistrSumBy = reader.GetString(fDISTRSUMBY)

                        End With
                        result.Add(row)
                    Loop
                End With
            End Using
        End Using

        Return result

    End Function

    ''' <summary>
    ''' Sums cost per income RowID: this document's own MTHI cost, plus cost from each included
    ''' overhead expense and import declaration, recalculated to the given rate and base. The
    ''' parameters shadow the document's rate, base and IncludeVATInCost, while CurrCode is still
    ''' the document's own.
    ''' </summary>
    Public Function GetRowIDCostSumsDictionary(Expenses As List(Of ExpensesDocRow),
                                               BorderCrossingDate As DateTime,
                                               CurrExChngRate As Decimal,
                                               CurrExChngBase As Decimal,
                                               IncludeVATInCost As Boolean) As Dictionary(Of Integer, Decimal)

        Dim forConvertedCostSumCalculation = New List(Of String)
        Dim forSimpleCostSumCalculation = New List(Of String)
        Dim fromImportDeclarationCostSumList = New List(Of String)

        ' Included documents are split three ways. Import declarations form one group.
        ' Foreign-currency documents whose rate differs (same currency) or whose date differs from
        ' the border date (other currency) need conversion. Everything else uses its national cost
        ' as is.
        For Each document As ExpensesDocRow In Expenses
            If document.Include Then
                If document.fDocType = DocumentType.MTImportDeclarationDoc Then
                    fromImportDeclarationCostSumList.Add(document.ISN.ToString)
                Else
                    If document.CurrCode <> BOS.NCC AndAlso
                       ((document.CurrCode = CurrCode AndAlso (document.CurrExChngRate <> CurrExChngRate OrElse
                          document.CurrExChngBase <> CurrExChngBase)) OrElse
                        (document.CurrCode <> CurrCode AndAlso document.DocDate <> BorderCrossingDate)) Then
                        forConvertedCostSumCalculation.Add(document.ISN.ToString)
                    Else
                        forSimpleCostSumCalculation.Add(document.ISN.ToString)
                    End If
                End If
            End If
        Next

        Dim result = New Dictionary(Of Integer, Decimal)

        Using command = New SqlCommand()

            With command
                .Connection = BOS.Connection()
                .CommandTimeout = BOS.ReportQueryTimeout
                .CommandText =
                    "WITH "

                ' Only needed for converted documents: for each currency, the latest rate on or
                ' before the border-crossing date.
                If forConvertedCostSumCalculation.Count > 0 Then
                    .CommandText &= " MAXDATES AS (" _
              & "   SELECT fCUR, MAX(fDATE) AS fDATE " _
              & "   FROM CURREXCHG " _
              & "   WHERE fDATE <= @BorderCrossingDate " _
              & "   GROUP BY fCUR " _
              & "  )," _
              & "  RATES AS (" _
              & "   SELECT R.fCUR, R.fRATE, R.fBASE " _
              & "   FROM CURREXCHG AS R " _
              & "   INNER JOIN MAXDATES AS D " _
              & "           ON (R.fCUR = D.fCUR AND R.fDATE = D.fDATE)" _
              & "  ), "
                    .Parameters.Add("@BorderCrossingDate", SqlDbType.SmallDateTime).Value = BorderCrossingDate

                End If

                .CommandText &= " LIST AS " _
              & "  (      " _
              & "   SELECT H.fROWID, "

                ' When the requested rate equals the document's, the stored national cost is used
                ' directly. Otherwise the currency cost is reconverted, so 100 at a new rate of
                ' 400 and base 1 gives 40000.00. In both cases VAT is stripped from VAT rows when
                ' requested: with VAT at 20, 1200 becomes 1000.00.
                If Me.CurrExChngRate = CurrExChngRate AndAlso Me.CurrExChngBase = CurrExChngBase Then

                    .CommandText &= " (CASE WHEN L.fVAT = 1 AND @IncludeVATInCost = 1 " _
              & "    THEN ROUND(H.fCOSTSUMM * 100 / (100 + @VATPercent), 2) " _
              & "    ELSE H.fCOSTSUMM " _
              & "  END) AS fCOSTSUMM "

                Else

                    .CommandText &= " ROUND((CASE WHEN L.fVAT = 1 And @IncludeVATInCost = 1 " _
              & "           THEN ROUND(H.fCURCOSTSUMM * 100 / (100 + @VATPercent), 2) " _
              & "           ELSE H.fCURCOSTSUMM " _
              & "         END) * @NewRate / @NewBase, 2) AS fCOSTSUMM "

                    .Parameters.Add("@NewRate", SqlDbType.Decimal).Value = CurrExChngRate
                    .Parameters.Add("@NewBase", SqlDbType.Decimal).Value = CurrExChngBase

                End If

                ' This document's own income rows, joined with its list to read each row's VAT
                ' flag.
                .CommandText &= "     FROM MTHI AS H " _
          & "      INNER JOIN MTINCOMELIST AS L" _
          & "              ON (H.fBASE = L.fISN AND H.fROWID = L.fROWID)" _
          & "      WHERE H.fBASE = @BaseISN "

                ' Overhead rows (op 'O') with positive cost, taken from the simple group. VAT is
                ' stripped according to each expense document's own INCLUDEVATINCOST value.
                If forSimpleCostSumCalculation.Count > 0 Then

                    .CommandText &= " UNION ALL  " _
              & "  SELECT H.fROWID ,"
                    .CommandText &= " (CASE WHEN CONVERT(bit, dbo.asf_GetRekvValue(D.fBODY, 'INCLUDEVATINCOST')) = 1 " _
              & "     THEN ROUND(H.fCOSTSUMM * 100 / (100 + @VATPercent), 2) " _
              & "     ELSE H.fCOSTSUMM " _
              & "   END) AS fCOSTSUMM "

                    .CommandText &= "  FROM MTHI AS H " _
                & "  INNER JOIN DOCUMENTS AS D " _
                & "          ON H.fBASE = D.fISN " _
                & "  WHERE H.fOP = @OverHeadOp AND D.fBASEISN = @BaseISN AND H.fCOSTSUMM > 0 " _
                & QuataVik.Core.StringExtension.CreateSQLListCondition(forSimpleCostSumCalculation, "D.fISN", True, False)

                End If

                ' Converted rows are first turned back into their document currency using that
                ' document's COURSECOUNT and CUREXCHNG. They are then converted with the new rate
                ' (same currency) or the border-date rate (other currency, defaulting to 1 when no
                ' rate exists). National cost 48000 at 480/1 gives 100, and at a new rate of 500
                ' that becomes 50000.00.
                If forConvertedCostSumCalculation.Count > 0 Then

                    .CommandText &= " UNION ALL  " _
              & "  SELECT H.fROWID, " _
              & "  fCOSTSUMM = CASE " _
              & "    WHEN D.fCUR = @CurrCode " _
              & "      THEN ROUND(((CASE WHEN CONVERT(bit, dbo.asf_GetRekvValue(D.fBODY, 'INCLUDEVATINCOST')) = 1 " _
              & "                     THEN ROUND(H.fCOSTSUMM * 100 / (100 + @VATPercent), 2) " _
              & "                     ELSE H.fCOSTSUMM " _
              & "                   END) * CONVERT(money, dbo.asf_GetRekvValue(D.fBODY, 'COURSECOUNT')) / " _
              & "           CONVERT(money, dbo.asf_GetRekvValue(D.fBODY, 'CUREXCHNG'))) * @NewRate / @NewBase, 2) " _
              & "      ELSE ROUND(((CASE WHEN CONVERT(bit, dbo.asf_GetRekvValue(D.fBODY, 'INCLUDEVATINCOST')) = 1 " _
              & "                     THEN ROUND(H.fCOSTSUMM * 100 / (100 + @VATPercent), 2) " _
              & "                     ELSE H.fCOSTSUMM " _
              & "                   END) * CONVERT(money, dbo.asf_GetRekvValue(D.fBODY, 'COURSECOUNT')) / " _
              & "           CONVERT(money, dbo.asf_GetRekvValue(D.fBODY, 'CUREXCHNG'))) * " _
              & "           IsNull(R.fRATE, 1) / IsNull(R.fBASE, 1), 2) " _
              & "      END" _
              & "      FROM MTHI AS H " _
              & " INNER JOIN DOCUMENTS AS D " _
              & "         ON H.fBASE = D.fISN " _
              & "  LEFT OUTER JOIN RATES AS R" _
              & "          ON D.fCUR = R.fCUR" _
              & "  WHERE H.fOP = @OverHeadOp AND D.fBASEISN = @BaseISN AND H.fCOSTSUMM > 0 " _
              & StringExtension.CreateSQLListCondition(forConvertedCostSumCalculation, "D.fISN", True, False)

                    .Parameters.Add("@CurrCode", SqlDbType.NChar, 3).Value = CurrCode

                    ' @NewRate may already have been added by the rate-mismatch branch above.
                    ' Adding it twice would fail.
                    If Not .Parameters.Contains("@NewRate") Then
                        .Parameters.Add("@NewRate", SqlDbType.Decimal).Value = CurrExChngRate
                        .Parameters.Add("@NewBase", SqlDbType.Decimal).Value = CurrExChngBase
                    End If

                End If

                ' Import-declaration rows (op 'B') are mapped to the income row through
                ' fBASEROWID. Their MTHI rows match either the list RowID or that RowID plus the
                ' 15000 offset used in the join.
                If fromImportDeclarationCostSumList.Count > 0 Then
                    .CommandText &= " UNION ALL  " _
              & "  SELECT L.fBASEROWID AS fROWID, H.fCOSTSUMM " _
              & "  FROM MTHI AS H" _
              & "  INNER JOIN MTIMPORTDECLARATIONLIST AS L " _
              & "          ON (H.fBASE = L.fISN AND (H.fROWID = L.fROWID OR " _
              & "              H.fROWID = L.fROWID + " & 15000 & ")) " _
              & "  WHERE H.fOP = @ImpDeclOp AND L.fBASEISN = @BaseISN AND H.fCOSTSUMM > 0 " _
              & StringExtension.CreateSQLListCondition(fromImportDeclarationCostSumList, "L.fISN", True, False)
                End If

                ' Grouping by RowID guarantees one value per row, so the dictionary Add below
                ' never meets a duplicate key.
                .CommandText &=
    " )" _
    & " " & " SELECT fROWID, SUM(fCOSTSUMM) AS fCOSTSUMM " _
    & " FROM LIST " _
    & " GROUP BY fROWID " _
    & " ORDER BY fROWID ASC "

                ' These parameters are shared by every part of the union. @IncludeVATInCost takes
                ' the method argument, not the document property.
                .Parameters.Add("@BaseISN", SqlDbType.UniqueIdentifier).Value = ISN
                .Parameters.Add("@OverHeadOp", SqlDbType.Char, 1).Value = "O"
                .Parameters.Add("@ImpDeclOp", SqlDbType.Char, 1).Value = "B"
                .Parameters.Add("@VATPercent", SqlDbType.Decimal).Value = BOS.Params.VAT
                .Parameters.Add("@IncludeVATInCost", SqlDbType.Bit).Value = IncludeVATInCost
            End With

            Using reader = command.ExecuteReader
                With reader
                    Dim fROWID As Integer = .GetOrdinal("fROWID")
                    Dim fCOSTSUMM As Integer = .GetOrdinal("fCOSTSUMM")

                    Do While .Read
                        result.Add(reader.GetInt32(fROWID), reader.GetDecimal(fCOSTSUMM))
                    Loop
                End With
            End Using
        End Using

        Return result

    End Function

#End Region

    ''' <summary>
    ''' Grid row of the specification. Setters of the validated columns clear that column's
    ''' forced-validation bit only when the value actually changes. In the string comparison VB
    ''' treats Nothing as equal to an empty string, so assigning Nothing over "" is not a change.
    ''' </summary>
    Public Class MTIncomeSpecificationRow
        Inherits DocumentGridRow
        <DocumentGridColumnAttribute("Code")>
        Public Property MTCode() As String
            Get
                Return _mtCode
            End Get
            Set(ByVal Value As String)
                If _mtCode <> Value Then
                    ResetForceValidationBit("MTCode")
                    _mtCode = Value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Display order. Store rewrites it from 0 in list order each time.
        ''' </summary>
        <DocumentGridColumnAttribute("RowNum")>
        Public Property RowNum As Short

        <DocumentGridColumnAttribute("MTID")>
        Public Property MTID As Integer

        <DocumentGridColumnAttribute("QTY")>
        Public Property Quantity() As Decimal
            Get
                Return _quantity
            End Get
            Set(ByVal Value As Decimal)
                If _quantity <> Value Then
                    ResetForceValidationBit("Quantity")
                    _quantity = Value
                End If
            End Set
        End Property

        <DocumentGridColumnAttribute("InitialCost")>
        Public Property InitialCost() As Decimal
            Get
                Return _initialCost
            End Get
            Set(ByVal Value As Decimal)
                If _initialCost <> Value Then
                    ResetForceValidationBit("InitialCost")
                    _initialCost = Value
                End If
            End Set
        End Property

        <DocumentGridColumnAttribute("Discount")>
        Public Property Discount As Decimal

        <DocumentGridColumnAttribute("Cost")>
        Public Property Cost() As Decimal
            Get
                Return _cost
            End Get
            Set(ByVal Value As Decimal)
                If _cost <> Value Then
                    ResetForceValidationBit("Cost")
                    _cost = Value
                End If
            End Set
        End Property

        <DocumentGridColumnAttribute("CostVAT")>
        Public Property CostVAT As Decimal

        <DocumentGridColumnAttribute("VAT")>
        Public Property VAT As Boolean

        <DocumentGridColumnAttribute("Summa")>
        Public Property Summa() As Decimal
            Get
                Return _summa
            End Get
            Set(ByVal Value As Decimal)
                If _summa <> Value Then
                    ResetForceValidationBit("Summa")
                    _summa = Value
                End If
            End Set
        End Property

        <DocumentGridColumnAttribute("Acc")>
        Public Property SyntAcc() As String
            Get
                Return _syntAcc
            End Get
            Set(ByVal Value As String)
                If _syntAcc <> Value Then
                    ResetForceValidationBit("SyntAcc")
                    _syntAcc = Value
                End If
            End Set
        End Property

        <DocumentGridColumnAttribute("CPACode")>
        Public Property CPACode() As String
        ''' <summary>
        ''' Stable row identity that links the row to its engine party and MTHI movements. It is
        ''' kept across stores, unlike RowNum.
        ''' </summary>
        <DocumentGridColumnAttribute("RowId")>
        Public Property RowID As Integer

        ''' <summary>
        ''' Set from the material's unit in Store or from the database in Load. When false,
        ''' ValidateQuantity rejects fractional quantities.
        ''' </summary>
        Public Property UnitFraction As Boolean

        ''' <summary>
        ''' Descriptive fields filled by Load. Store does not write them back.
        ''' </summary>
        Public Property MTName As String
        Public Property FullName As String
        Public Property UnitBrief As String

        Private _mtCode As String = String.Empty
        Private _quantity As Decimal = 0
        Private _initialCost As Decimal = 0
        Private _cost As Decimal = 0
        Private _summa As Decimal = 0
        Private _syntAcc As String = String.Empty

        ''' <summary>
        ''' An MTID of -1 marks the material as unresolved. In convert mode Store creates a material
        ''' for such rows.
        ''' </summary>
        Public Sub New(po As QuataVik.Core.PersistableObject)
            MyBase.New(po)
            Me.MTID = -1
            Me.CPACode = ""
            Me.UnitFraction = False
            Me.MTName = ""
            Me.FullName = ""
            Me.UnitBrief = ""
        End Sub

        ''' <summary>
        ''' Stops after an empty-code error. Otherwise it checks the code against the material
        ''' directory, passing the document's cache-relevance flag.
        ''' </summary>
        Private Shared Sub ValidateCode(row As MTIncomeSpecificationRow, info As ErrorInfo)
            PropertyValidators.EmptyStringValidate(row.MTCode, info, QuataVik.Core.Resources.Code)
            If info.ErrorType = ErrorType.Critical Then Exit Sub
            ' Проверяем наличие введенного материала в справочнике материалов
            PropertyValidator.ValidateMaterial(row.PO.BOSBase, row.MTCode, info, row.PO.CheckDBCacheRelevance)
        End Sub

        Private Shared Sub ValidateInitialCost(row As MTIncomeSpecificationRow, info As ErrorInfo)
            PropertyValidators.NonNegativeValidate(row.InitialCost, info, QuataVik.Core.Resources.Price)
        End Sub

        Private Shared Sub ValidateCost(row As MTIncomeSpecificationRow, info As ErrorInfo)
            PropertyValidators.NonNegativeValidate(row.Cost, info, QuataVik.Core.Resources.DiscountedPrice)
        End Sub

        ''' <summary>
        ''' Quantity must be positive. For a unit without fractions it must also be whole: 2.5 fails
        ''' because Fix gives 2. That check sets a critical error even if the positive check already
        ''' reported one.
        ''' </summary>
        Private Shared Sub ValidateQuantity(row As MTIncomeSpecificationRow, info As ErrorInfo)
            PropertyValidators.PositiveValidate(row.Quantity, info, QuataVik.Core.Resources.Quantity)
            If Not row.UnitFraction AndAlso row.Quantity <> Fix(row.Quantity) Then
                info.ErrorType = ErrorType.Critical
                info.ErrorText = String.Format(Accountant.BusinessObjects.Resources.Resources.MTQntUnitHavntFractionalPart, row.MTCode)
            End If
        End Sub

        Private Shared Sub ValidateSumma(row As MTIncomeSpecificationRow, info As ErrorInfo)
            PropertyValidators.PositiveValidate(row.Summa, info, QuataVik.Core.Resources.Summa)
        End Sub

        ''' <summary>
        ''' Stops after an empty-account error. Otherwise it checks that the account exists and is a
        ''' leaf.
        ''' </summary>
        Private Shared Sub ValidateSyntAcc(row As MTIncomeSpecificationRow, info As ErrorInfo)
            PropertyValidators.EmptyStringValidate(row.SyntAcc, info, QuataVik.Core.Resources.Account)
            If info.ErrorType = ErrorType.Critical Then Exit Sub
            'Проверяем наличие счета в справочнике счетов и то, что счет лист.
            PropertyValidator.ValidateLeafAccount(row.PO.BOSBase, row.SyntAcc, info, row.PO.CheckDBCacheRelevance)
        End Sub

        ''' <summary>
        ''' The validator keys match the property names passed to ResetForceValidationBit, which
        ''' ties each column setter to its check.
        ''' </summary>
        Shared Sub New()
            RegisterPropertyValidators(GetType(MTIncomeSpecificationRow), True, New Dictionary(Of String, Action(Of DocumentGridRow, ErrorInfo)) From {
                {"MTCode", AddressOf ValidateCode},
                {"InitialCost", AddressOf ValidateInitialCost},
                {"Cost", AddressOf ValidateCost},
                {"Quantity", AddressOf ValidateQuantity},
                {"Summa", AddressOf ValidateSumma},
                {"SyntAcc", AddressOf ValidateSyntAcc}})
        End Sub
    End Class

    ''' <summary>
    ''' One expense document offered for cost distribution. Include starts true, and
    ''' GetRowIDCostSumsDictionary skips rows where it is false. Rate and base default to 1 when the
    ''' body holds no value.
    ''' </summary>
    Public Class ExpensesDocRow
        Public Property Include As Boolean = True
        Public Property ISN() As Guid
        Public Property DocDate() As DateTime
        Public Property DocNum() As String = ""
        Public Property fDocType() As DocumentType
        Public Property DocType() As String = ""
        Public Property CurrCode() As String = ""
        Public Property Summa() As Decimal
        Public Property PartCode() As String = ""
        Public Property PartCaption() As String = ""
        Public Property Comment() As String = ""
        Public Property CurrExChngRate() As Decimal = 1
        Public Property CurrExChngBase() As Decimal = 1
        Public Property DistrType As String = ""
        Public Property DistrSumBy As String = ""
    End Class

End Class
