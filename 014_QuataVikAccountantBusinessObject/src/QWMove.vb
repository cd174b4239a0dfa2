' Represents a stock-movement document that transfers materials from one department and
' responsible person to another, with one specification row per material. Load restores the
' per-row party selections first, because draft row sums are rebuilt from them, and then reads the
' rows through a stored procedure. Store checks the document, resolves material IDs, and saves
' draft party choices. When the document is processed, it runs QWEngine.Expense and
' QWEngine.IncomeForMove for each row to fill the row sums. It then rebuilds the system entries,
' rewrites the rows through asp_addMTMoveList, and calls the base Store last. QWList and
' QWExpDocSelectedPartiesList are linked through each row's RowID, which MTRowFindPredicate
' matches.
Imports QuataVik.Accountant.BusinessObjects.Engines
Imports QuataVik.Accountant.BusinessObjects.Engines.Engines
Imports QuataVik.Accountant.BusinessObjects.Engines.MTEngine
Imports QuataVik.Core
Imports DevExpress.XtraEditors.DXErrorProvider
Public Class QWMove
	Inherits Document
       ''' <summary>
       ''' Holds the party rows chosen for grid rows, each linked to a row through its RowID. Load
       ''' fills it from the processed specification list or from the draft list. Store hands it to
       ''' QWEngine before the expense pass, and Load also uses it to rebuild draft sums.
       ''' </summary>
       Public QWExpDocSelectedPartiesList As List(Of PartyRow)

       ''' <summary>
       ''' Passes Guid.Empty, so nothing is loaded and the result is a new document that is not yet
       ''' stored.
       ''' </summary>
       Public Sub New(bos As BusinessObjectsServer)
           Me.New(bos, Guid.Empty)
       End Sub

       Public Sub New(bos As BusinessObjectsServer, isn As Guid)
           MyBase.New(bos, True, "")
           Me.QWExpDocSelectedPartiesList = New List(Of PartyRow)()
           ' Loads only for a real key; the state flags below must be computed after this, because
           ' StoredInDb and the draft state come from the load.
           If (isn <> Guid.Empty) Then
               Load(isn)
           End If

           ' A document that is new, a draft or deleted gets its rows re-resolved and rewritten on
           ' Store. Material validation receives the same flag, and when the flag is false the
           ' materials cache is reloaded here instead.
           Me.StateNewOrDraftOrDeleted = (Not Me.StoredInDb OrElse Me.IsDraftOrDeleted)
           Me.CheckDBCacheRelevance = Me.StateNewOrDraftOrDeleted
           If (Not Me.CheckDBCacheRelevance) Then bos.Cache.Materials().ReloadIfNecessary()
       End Sub

       ''' <summary>
       ''' One line of the movement grid. The MTCode and Quantity setters reset their
       ''' force-validation bit only when the value actually changes, so assigning the same value
       ''' keeps the existing validation state.
       ''' </summary>
       Public Class QWMoveSpecificationRow
           Inherits DocumentGridRow
           <DocumentGridColumnAttribute("Code")>
           Public Property MTCode As String
               Get
                   Return Me._mtCode
               End Get
               Set(value As String)
                   If Me._mtCode <> value Then
                       Me.ResetForceValidationBit("MTCode")
                       Me._mtCode = value
                   End If
               End Set
           End Property
           Private _mtCode As String = String.Empty

           ''' <summary>
           ''' Store compares this value against -1 after the material lookup to decide, in
           ''' ConvertMode, whether to create the material.
           ''' </summary>
           <DocumentGridColumnAttribute("MTID")>
           Public Property MTID As Integer = -1

           <DocumentGridColumnAttribute("RowNum")>
           Public Property RowNum As Short

           <DocumentGridColumnAttribute("QTY")>
           Public Property Quantity As Decimal
               Get
                   Return Me._quantity
               End Get
               Set(value As Decimal)
                   If Me._quantity <> value Then
                       Me.ResetForceValidationBit("Quantity")
                       Me._quantity = value
                   End If
               End Set
           End Property
           Private _quantity As Decimal = 0D

           <DocumentGridColumnAttribute("Summa")>
           Public Property Summa As Decimal

           <DocumentGridColumnAttribute("Expense")>
           Public Property ExpenseMethod As String = ""

           <DocumentGridColumnAttribute("RowId")>
           Public Property RowID As Integer

           <DocumentGridColumnAttribute("PartyMethod")>
           Public Property PartyMethod As String

           ''' <summary>
           ''' These properties are not grid columns. UnitFraction decides whether ValidateQuantity
           ''' accepts a fractional quantity; Load sets it from the reader and Store sets it from
           ''' the unit cache.
           ''' </summary>
           Public Property UnitFraction As Boolean = False
           Public Property MTName As String = ""
           Public Property FullName As String = ""
           Public Property UnitBrief As String = ""

           ''' <summary>
           ''' Runs once per type. The dictionary keys must match the property names passed to
           ''' ResetForceValidationBit in the setters above.
           ''' </summary>
           Shared Sub New()
               RegisterPropertyValidators(GetType(QWMoveSpecificationRow), True, New Dictionary(Of String, Action(Of DocumentGridRow, ErrorInfo)) From {
                   {"MTCode", AddressOf ValidateCode},
                   {"Quantity", AddressOf ValidateQuantity}
               })
           End Sub

           ''' <summary>
           ''' Stops after a critical empty-code error, so the material lookup never runs for a
           ''' blank code. The lookup receives the owning document's CheckDBCacheRelevance flag.
           ''' </summary>
           Private Shared Sub ValidateCode(row As QWMoveSpecificationRow, info As ErrorInfo)
               PropertyValidators.EmptyStringValidate(row.MTCode, info, QuataVik.Core.Resources.Code)
               If info.ErrorType = ErrorType.Critical Then Exit Sub
               PropertyValidator.ValidateMaterial(row.PO.BOSBase, row.MTCode, info, row.PO.CheckDBCacheRelevance)
           End Sub

           ''' <summary>
           ''' Runs the positive check first; the whole-number check can then overwrite its result.
           ''' For example, 2.5 with UnitFraction False gives Fix(2.5) = 2, which differs from 2.5,
           ''' so the row gets a critical error naming MTCode, while 3.0 passes.
           ''' </summary>
           Private Shared Sub ValidateQuantity(row As QWMoveSpecificationRow, info As ErrorInfo)
               PropertyValidators.PositiveValidate(row.Quantity, info, QuataVik.Core.Resources.Quantity)
               If Not row.UnitFraction AndAlso row.Quantity <> Fix(row.Quantity) Then
                   info.ErrorType = ErrorType.Critical
                   info.ErrorText = String.Format(Resources.Resources.MTQntUnitHavntFractionalPart, row.MTCode)
               End If
           End Sub

           Public Sub New(po As PersistableObject)
               MyBase.New(po)
           End Sub
       End Class

	''' <summary>
	''' Written to the body and read back. In ConvertMode, ParseBody resets it to the number of
	''' parsed rows.
	''' </summary>
	Public Property MaxRowId() As Integer
	Public Property DepartmentOut As String = ""
	Public Property ResponsePersonOutCode As String = ""
       Public Property DepartmentIn As String = ""
	Public Property ResponsePersonInCode As String = ""
	Public Property QWList() As New List(Of QWMoveSpecificationRow)

	''' <summary>
	''' After the common fields, writes both departments and MaxRowId; ParseBody reads them back
	''' under the matching keys.
	''' </summary>
	Protected Overrides Sub FillBody(bodyWriter As DocumentBodyWriter)
		Call CommonFillBody(bodyWriter)
		bodyWriter.WriteString("DepartmentOut", DepartmentOut)
		bodyWriter.WriteString("DepartmentIn", DepartmentIn)
           bodyWriter.WriteInteger("MaxRowId", Me.MaxRowId)
       End Sub

	Protected Overrides Sub ParseBody(bodyReader As DocumentBodyReader)
		Call CommonParseBody(bodyReader)
		With bodyReader
               Me.DepartmentOut = .GetString("DepartmentOut")
               Me.DepartmentIn = .GetString("DepartmentIn")
               MaxRowId = .GetInteger("MaxRowID")

               ' Only in ConvertMode does the body carry the responsible-person codes and the row
               ' list; the codes are turned into IDs before the rows are read.
               If BOS.ConvertMode Then
                   ResponsePersonOutCode = bodyReader.GetString("ResponsPersonOut")
                   ResponsePersonInCode = bodyReader.GetString("ResponsPersonIn")
                   GettingIdentifiersFromCodes()
                   QWList = bodyReader.GetList(Of QWMoveSpecificationRow)("QWLIST", Function() New QWMoveSpecificationRow(Me))
                   ' Renumbers the parsed rows from 0 so that RowNum equals RowID. With 3 rows
                   ' they get 0, 1 and 2, and after the third row i = 3 = Count, so MaxRowId
                   ' becomes 3. An empty list leaves the parsed MaxRowId unchanged.
                   Dim i As Short = 0
                   For Each p In QWList
                       p.RowNum = i
                       p.RowID = i
                       i += 1
                       If i = QWList.Count Then MaxRowId = i
                   Next p
               End If
           End With
	End Sub

	''' <summary>
	''' Translates the stored responsible-employee IDs into the codes that the rest of this class
	''' works with.
	''' </summary>
	Protected Overrides Sub GettingCodesFromIdentifiers()
           Me.ResponsePersonOutCode = modDocs.GetEmployeeCodeFromEmployeeID(Me.BOS, Me.EmplIDRespOut, Nothing)
           Me.ResponsePersonInCode = modDocs.GetEmployeeCodeFromEmployeeID(Me.BOS, Me.EmplIDRespIn, Nothing)
       End Sub

	''' <summary>
	''' The reverse of GettingCodesFromIdentifiers: fills EmplIDRespOut and EmplIDRespIn from the
	''' two codes.
	''' </summary>
	Protected Overrides Sub GettingIdentifiersFromCodes()
           Me.EmplIDRespOut = modDocs.GetEmployeeIDFromEmployeeCode(Me.BOS, Me.ResponsePersonOutCode, Nothing)
           Me.EmplIDRespIn = modDocs.GetEmployeeIDFromEmployeeCode(Me.BOS, Me.ResponsePersonInCode, Nothing)
       End Sub

       Public Overrides Sub Load(mISN As Guid)
		' The base load runs first, because the draft and deleted flags tested below come from it.
		Call MyBase.Load(mISN)
           If BOS.ConvertMode = False Then
               ' A processed document restores its specification party list and a draft restores
               ' its draft list. A deleted document restores neither and keeps the empty list
               ' created in the constructor.
               If Not Me.IsDraftOrDeleted Then
                   QWExpDocSelectedPartiesList = BOS.CS.RestoreQWExpDocSpecList(mISN)
               ElseIf Not Me.IsDeleted Then
                   QWExpDocSelectedPartiesList = BOS.CS.RestoreQWExpDraftList(mISN)
               End If
           End If

           ' Reads rows only when none exist yet, so rows already filled by ParseBody in
           ' ConvertMode are not read a second time.
           If QWList.Count = 0 Then

			Dim GridRow As QWMoveSpecificationRow
			Dim MTIdx, MTNameIdx, FullCaptionIdx, UnitBriefIdx, QntIdx, SummaIdx As Integer
			Dim ExpMethodIdx, MTExpMethodIdx, RowIdIdx, RowNumIdx, MTCodeIdx, UnitFractionIdx, PartyMethod As Integer

			' Refreshes the draft's party data against the current outgoing department and
			' responsible person before the row sums below are computed from it.
			If Me.IsDraft Then
                   For Each pr In QWExpDocSelectedPartiesList
                       BOS.CS.RefreshQWPartyData(pr, DepartmentOut, EmplIDRespOut)
                   Next
               End If

			Using cmd As New SqlClient.SqlCommand
                   cmd.Connection = Me.BOS.Connection
				cmd.CommandType = CommandType.StoredProcedure
				cmd.CommandText = "asp_LoadMTMoveList"
				With cmd
					.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mISN
					Using Rdr As SqlClient.SqlDataReader = .ExecuteReader
						With Rdr
							' Column ordinals are looked up once, before the read loop, and then
							' reused for every row.
							MTIdx = .GetOrdinal("fMTID")
							MTNameIdx = .GetOrdinal("fMTNAME")
							FullCaptionIdx = .GetOrdinal("fFULLCAPTION")
							UnitBriefIdx = .GetOrdinal("fUNITBRIEF")
							QntIdx = .GetOrdinal("fQUANTITY")
							SummaIdx = .GetOrdinal("fSUMMA")
							ExpMethodIdx = .GetOrdinal("fEXPMETHOD")
							MTExpMethodIdx = .GetOrdinal("MTEXPMETHOD")
							RowIdIdx = .GetOrdinal("fROWID")
							RowNumIdx = .GetOrdinal("fROWNUM")
							MTCodeIdx = .GetOrdinal("fMTCODE")
							UnitFractionIdx = .GetOrdinal("fUNITFRACTION")
                               PartyMethod = .GetOrdinal("fPARTYMETHOD")
                               While .Read
								GridRow = New QWMoveSpecificationRow(Me)
                                   With GridRow
                                       .MTID = Rdr.GetInt32(MTIdx)
                                       .MTName = Rdr.GetString(MTNameIdx)
                                       .FullName = Rdr.GetString(FullCaptionIdx)
                                       .RowNum = Rdr.GetInt16(RowNumIdx)
                                       .UnitBrief = Rdr.GetString(UnitBriefIdx)
                                       .Quantity = Rdr.GetDecimal(QntIdx)
                                       .RowID = Rdr.GetInt32(RowIdIdx)
                                       ' A draft takes the material's current expense method
                                       ' (MTEXPMETHOD); a processed document keeps the one stored
                                       ' with the row.
                                       If Me.IsDraft Then .ExpenseMethod = Rdr.GetString(MTExpMethodIdx) Else .ExpenseMethod = Rdr.GetString(ExpMethodIdx)
                                       ' Maps the stored bit to a resource string; from here on
                                       ' the class compares PartyMethod against these strings, not
                                       ' against a boolean.
                                       .PartyMethod = If(Rdr.GetBoolean(PartyMethod), QuataVik.Core.Resources.PartySelected, QuataVik.Core.Resources.AutoSelection)
                                       ' A draft with chosen parties rebuilds its sum from the
                                       ' parties matched by RowID, rounding each ExpQty × Cost to
                                       ' 2 places before adding. For example, 2 × 10.50 and 1 ×
                                       ' 4.25 give 21.00 + 4.25 = 25.25; every other row keeps the
                                       ' stored fSUMMA.
                                       If Me.IsDraft AndAlso .PartyMethod = QuataVik.Core.Resources.PartySelected Then
                                           Dim pred = New MTRowFindPredicate(.RowID)
                                           Dim prList = QWExpDocSelectedPartiesList.FindAll(AddressOf pred.FindGridRowInList)
                                           For Each Party In prList
                                               .Summa += (Party.ExpQty * Party.Cost).RoundAs(2)
                                           Next
                                       Else
                                           .Summa = Rdr.GetDecimal(SummaIdx)
                                       End If
                                       .MTCode = Rdr.GetString(MTCodeIdx)
                                       .UnitFraction = Rdr.GetBoolean(UnitFractionIdx)
                                       ' A deleted document restores no party list, so its rows
                                       ' are shown as automatic selection.
                                       If Me.IsDeleted Then .PartyMethod = QuataVik.Core.Resources.AutoSelection
                                   End With
                                   Me.QWList.Add(GridRow)
							End While
						End With
					End Using
				End With
			End Using
		End If
	End Sub

	Public Overrides Sub Store(sr As StoreRequest)

           Dim DepIdN, DepIdO As Integer
           Dim QWListSumm As Decimal

           Dim toBeRemovedList As New List(Of PartyRow)
		' Illegal characters are removed and the engine is initialised before any check or
		' database work starts.
		RemoveIllegalChars()
           QWEngine.Initialize()

		If BOS.ConvertMode = False Then BOS.CS.CheckWorkingPeriod(Me.DocDate, True, "Date")

           ' Only a processed store needs rows and a real movement. Identical departments together
           ' with identical responsible persons are rejected; the same department with a different
           ' person is allowed.
           If sr.MakeDraft = False Then

               If QWList.Count = 0 Then Throw New ASException(String.Format(QuataVik.Core.Resources.NamedListIsEpmty, QuataVik.Core.Resources.ItemList), "QWList")
               If Me.DepartmentOut = Me.DepartmentIn AndAlso Me.ResponsePersonInCode = Me.ResponsePersonOutCode Then _
               Throw New ASException(Resources.Resources.ValidQWMoveDepsValues, "ResponsePersonInCode")

           End If


           ' For documents whose rows will be rewritten, re-resolves each material ID from its
           ' code. The found cache row supplies the unit's fraction flag and, when the row has
           ' none, a default expense method. In ConvertMode a missing material is created and the
           ' cache is reloaded, so later rows can find it.
           If Me.StateNewOrDraftOrDeleted Then

               BOS.Cache.Materials.ReloadIfNecessary()
               BOS.Cache.QntUnits.ReloadIfNecessary()
               Dim mt As Material
               Dim row As Directories.MaterialsCacheRow = Nothing
               mt = New Material(BOS)
               For Each GridRow As QWMoveSpecificationRow In QWList
                   GridRow.MTID = modDocs.GetMaterialIdFromCode(BOS, GridRow.MTCode, row, False)
                   If row IsNot Nothing Then
                       Dim qr = BOS.Cache.QntUnits.GetQntUnitByCode(row.Unit, False)
                       GridRow.UnitFraction = qr.Fraction
                       If String.IsNullOrWhiteSpace(GridRow.ExpenseMethod) Then GridRow.ExpenseMethod = row.ExpenseMethod
                   ElseIf BOS.ConvertMode AndAlso GridRow.MTID = -1 Then
                       GridRow.MTID = modDocs.GetNewMaterialDocument(BOS, GridRow.MTCode, GridRow.MTName, GridRow.ExpenseMethod, mt)
                       GridRow.UnitFraction = mt.UnitFraction
                       If String.IsNullOrWhiteSpace(GridRow.ExpenseMethod) Then GridRow.ExpenseMethod = mt.ExpenseMethod
                       BOS.Cache.Materials.ReloadIfNecessary()
                   End If
               Next

               ' Validation runs after the IDs and UnitFraction are set, so the quantity check
               ' uses the current unit.
               If BOS.ConvertMode = False Then DocumentGridRow.ValidateList(QWList, Nothing, False)

           End If


           ' Entries are regenerated only when requested and allowed by
           ' ValidateOnRegenerateSystemEntries. An imported document stored in the
           ' regenerate-or-delete mode that does not qualify gets an empty entry list instead.
           Dim regenerate As Boolean = sr.RegenerateEntries AndAlso ValidateOnRegenerateSystemEntries(sr)
           If regenerate Then

               Dim entries = GenerateSystemEntries()
               SetNewEntryList()
               For Each en In entries
                   AddNewEntry(en)
               Next en

           ElseIf sr.IsImported AndAlso sr.StoreMode = StoreMode.WithRegenerateSystemEntriesOrDeleteEntries Then
               SetNewEntryList()
           End If

           ' Everything below runs only when ProcessStoreMode returns False; otherwise this method
           ' stores nothing else.
           If ProcessStoreMode(sr) = False Then

               If BOS.ConvertMode = False Then

                   ' A new order number is taken for an unsaved document or when its date has
                   ' changed.
                   If Me.StoredInDb = False OrElse Me.DocDate <> Me.OldDocDate Then Me.DocOrderNum = Me.GetDocOrderNum
               End If

               ' The stored rows are deleted here because the loop near the end writes the whole
               ' list again.
               If Me.StoredInDb AndAlso (Me.StateNewOrDraftOrDeleted) Then modDocs.DeleteMTMoveList(BOS, Me.ISN)

               ' Handles the draft transitions. A stored processed document turned into a draft
               ' has its transactions removed, a draft saved again as a draft drops its old party
               ' list before the list is rewritten, and a draft being processed drops its draft
               ' list.
               If sr.MakeDraft Then
                   If Not Me.IsDraftOrDeleted Then
                       If Me.StoredInDb Then QWEngine.DeleteTrans(True)
                   ElseIf Not Me.IsDeleted Then
                       modDocs.DeleteQWExpDraftList(BOS, Me.ISN)
                   End If
               Else
                   If Me.IsDraft Then
                       modDocs.DeleteQWExpDraftList(BOS, Me.ISN)
                   End If
               End If


               ' Saves each draft party choice, but only for rows set to PartySelected and only
               ' for party rows that pass FindGridRowGtZeroQtyInList for that row's RowID.
               If sr.MakeDraft Then
                   For Each pr In QWList
                       If pr.PartyMethod = QuataVik.Core.Resources.PartySelected Then
                           Dim pred = New MTRowFindPredicate(pr.RowID)
                           Dim prList = QWExpDocSelectedPartiesList.FindAll(AddressOf pred.FindGridRowGtZeroQtyInList)
                           For Each Par In prList
                               Using cmd As New SqlClient.SqlCommand
                                   cmd.Connection = Me.BOS.Connection
                                   cmd.CommandType = CommandType.StoredProcedure
                                   cmd.CommandText = "asp_addQWExpDraftList"
                                   With cmd
                                       .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = Me.ISN
                                       .Parameters.Add("@RowID", SqlDbType.Int).Value = Par.GridRow
                                       .Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = Par.Base
                                       .Parameters.Add("@PartyRow", SqlDbType.Int).Value = Par.Row
                                       .Parameters.Add("@Quantity", SqlDbType.Money).Value = Par.ExpQty
                                       .Parameters.Add("@Summa", SqlDbType.Money).Value = Par.ExpSumma
                                       .ExecuteNonQuery()
                                   End With
                               End Using
                           Next
                       End If
                   Next
               End If

               ' Both values are employee IDs resolved from the responsible-person codes and
               ' passed to the engine for each side of the movement.
               DepIdN = modDocs.GetEmployeeIDFromEmployeeCode(Me.BOS, Me.ResponsePersonInCode, Nothing)
               DepIdO = modDocs.GetEmployeeIDFromEmployeeCode(Me.BOS, Me.ResponsePersonOutCode, Nothing)

               QWListSumm = 0

               ' The expense pass runs when a draft or deleted document is processed, or when a
               ' new document is stored as processed. For each row it runs the expense from the
               ' outgoing side, then the income into the incoming side; both calls share
               ' toBeRemovedList, and QWListSumm is copied into the row's Summa.
               If sr.MakeDraft = False AndAlso Me.IsDraftOrDeleted Then

                   If QWList.Count <> 0 AndAlso BOS.ConvertMode = False Then

                       QWEngine.qwExpSelectedPartiesList = QWExpDocSelectedPartiesList

                       QWEngine.CheckParamValues(Me.DepartmentOut, "")
                       QWEngine.CheckParamValues(Me.DepartmentIn, "")
                       For Each GridRow As QWMoveSpecificationRow In QWList
                           QWEngine.Expense(Me.DepartmentOut, DepIdO, GridRow.MTID,
                                            GridRow.MTCode, GridRow.ExpenseMethod, GridRow.Quantity, GridRow.RowID, "QWM", toBeRemovedList,
                                            GridRow.PartyMethod = QuataVik.Core.Resources.AutoSelection, QWListSumm, Me.DepartmentIn)
                           GridRow.Summa = QWListSumm
                           QWEngine.IncomeForMove(Me.DepartmentIn, DepIdN, GridRow.MTID, GridRow.RowID, Me.DepartmentOut, "QWM", toBeRemovedList)
                       Next

                   End If

               Else

                   If sr.MakeDraft = False AndAlso (QWList.Count <> 0) AndAlso BOS.ConvertMode = False Then

                       ' A stored document that was already processed skips the expense pass and
                       ' only updates its engine rows.
                       If Me.StoredInDb = False Then

                           QWEngine.qwExpSelectedPartiesList = QWExpDocSelectedPartiesList

                           QWEngine.CheckParamValues(Me.DepartmentOut, "")
                           QWEngine.CheckParamValues(Me.DepartmentIn, "")
                           For Each GridRow As QWMoveSpecificationRow In QWList
                               QWEngine.Expense(Me.DepartmentOut, DepIdO, GridRow.MTID,
                                                                    GridRow.MTCode, GridRow.ExpenseMethod, GridRow.Quantity, GridRow.RowID, "QWM", toBeRemovedList,
                                                GridRow.PartyMethod = QuataVik.Core.Resources.AutoSelection, QWListSumm, Me.DepartmentIn)
                               GridRow.Summa = QWListSumm
                               QWEngine.IncomeForMove(Me.DepartmentIn, DepIdN, GridRow.MTID, GridRow.RowID, Me.DepartmentOut, "QWM", toBeRemovedList)
                           Next

                       Else
                           QWEngine.UpdateQWHIRows()
                       End If

                   End If

               End If

               ' Entries are built again once the expense pass has set the row sums.
               If regenerate AndAlso sr.MakeDraft = False Then
                   SetNewEntryList()
                   For Each en In GenerateSystemEntries()
                       AddNewEntry(en)
                   Next en
               End If

               ' Rewrites every row. RowNum is renumbered from 0 in list order while RowID is
               ' kept, so the party rows stay linked to their grid rows.
               If Me.StateNewOrDraftOrDeleted Then

                   Dim rowNum As Short = 0
                   For Each GridRow As QWMoveSpecificationRow In QWList

                       Using cmd As New SqlClient.SqlCommand
                           cmd.Connection = Me.BOS.Connection
                           cmd.CommandType = CommandType.StoredProcedure
                           cmd.CommandText = "asp_addMTMoveList"
                           With cmd
                               .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = Me.ISN
                               .Parameters.Add("@MTID", SqlDbType.Int).Value = GridRow.MTID
                               .Parameters.Add("@RowNum", SqlDbType.SmallInt).Value = rowNum
                               .Parameters.Add("@Quantity", SqlDbType.Money).Value = GridRow.Quantity
                               ' A draft row with automatic selection is saved with a zero sum,
                               ' because its parties and cost are chosen only when the document is
                               ' processed.
                               If sr.MakeDraft AndAlso GridRow.PartyMethod = QuataVik.Core.Resources.AutoSelection Then GridRow.Summa = 0
                               .Parameters.Add("@Summa", SqlDbType.Money).Value = GridRow.Summa
                               .Parameters.Add("@AccIncExp", SqlDbType.NVarChar, 12).Value = ""
                               .Parameters.Add("@ExpMethod", SqlDbType.Char, 1).Value = GridRow.ExpenseMethod
                               .Parameters.Add("@RowID", SqlDbType.Int).Value = GridRow.RowID
                               ' The bit is True only when PartyMethod is non-blank and is not
                               ' automatic selection, which matches how Load maps the bit back.
                               .Parameters.Add("@PartyMethod", SqlDbType.Bit).Value =
                                   Not String.IsNullOrWhiteSpace(GridRow.PartyMethod) AndAlso (GridRow.PartyMethod <> QuataVik.Core.Resources.AutoSelection)
                               rowNum += 1
                               .ExecuteNonQuery()
                           End With
                       End Using
                   Next
                   ' The document total is taken after the expense pass has set the row sums; in
                   ' ConvertMode the total is left as it was.
                   If BOS.ConvertMode = False Then
                       Me.Summ = CalcQWListSumm()
                   End If
               End If
               ' The base store runs last, after the rows, party lists and entries are in place.
               Call MyBase.Store(sr)
           End If

       End Sub

	''' <summary>
	''' Copies the header into a new, unsaved document and restores the source's party list from the
	''' database by its ISN. Rows with automatic selection lose their sum and their party rows, so
	''' the engine chooses parties again. Entries are copied only when the parameter allows it and
	''' the source has manually edited stored entries.
	''' </summary>
	Friend Overrides Function Clone() As Document
		Dim doc = New QWMove(Me.BOS)
		With doc
			.DocDate = Me.DocDate
               .DepartmentIn = Me.DepartmentIn
			.DepartmentOut = Me.DepartmentOut
			.ResponsePersonInCode = Me.ResponsePersonInCode
			.ResponsePersonOutCode = Me.ResponsePersonOutCode
			.AnalyticGroup1 = Me.AnalyticGroup1
			.AnalyticGroup2 = Me.AnalyticGroup2
               .Comment = Me.Comment
               .MaxRowId = Me.MaxRowId
               If Not Me.IsDraftOrDeleted Then
                   .QWExpDocSelectedPartiesList = BOS.CS.RestoreQWExpDocSpecList(Me.ISN)
               ElseIf Not Me.IsDeleted Then
                   .QWExpDocSelectedPartiesList = BOS.CS.RestoreQWExpDraftList(Me.ISN)
               End If

			For Each GridRow As QWMoveSpecificationRow In QWList
				Dim gr = New QWMoveSpecificationRow(doc)
				GridRow.Clone(gr)
                   If gr.PartyMethod = QuataVik.Core.Resources.AutoSelection Then
                       gr.Summa = 0D
                       Dim pred = New MTRowFindPredicate(gr.RowID)
                       .QWExpDocSelectedPartiesList.RemoveAll(AddressOf pred.FindGridRowInList)
                   End If
                   .QWList.Add(gr)
			Next

               If BOS.Params.CopyDocumentEntries Then
                   If Me.EntryState = EntryStates.ManualEdited AndAlso Me.GetStoredEntriesList.Count > 0 Then
                       For Each e In Me.GetStoredEntriesList
                           .AddNewEntry(e.Clone(doc))
                       Next
                   End If
               End If
           End With
		Return doc
	End Function

	''' <summary>
	''' Adds up the row sums; an empty list gives 0. Store uses it for Summ and
	''' GenerateSystemEntries uses it for the entry amount.
	''' </summary>
	Private Function CalcQWListSumm() As Decimal
		Dim summa As Decimal = 0
		For Each row As QWMoveSpecificationRow In QWList
			summa += row.Summa
		Next
		Return summa
       End Function

       Public Overrides Sub Delete(Optional IsFullDelete As Boolean = False)
           ' A full delete also removes the stored movement rows before the base delete runs.
           If IsFullDelete Then
               modDocs.DeleteMTMoveList(BOS, Me.ISN)
           End If
           MyBase.Delete(IsFullDelete)
       End Sub

       ''' <summary>
       ''' Builds a single exchange object with one specification row per grid row. PartyMethod is
       ''' exported as its resource string, IsDraft is also True for deleted documents, and
       ''' DocHasSystemEntries is True only for the two system-generated entry states.
       ''' </summary>
       Public Overrides Function PrepareToExport() As QuataVik.Core.Exchange.ExchangeBase()
           Dim doc As Exchange.QWMove
           Dim Row As QWMoveSpecificationRow
           Dim GridRow As Exchange.MTExpenseSpecificationRow

           doc = New Exchange.QWMove
           With doc
               .DocumentNumber = Me.DocNum
               .DocumentDate = Me.DocDate
               .Comment = Me.Comment
               .ExpenseDepartmentCode = Me.DepartmentOut
               .IncomeDepartmentCode = Me.DepartmentIn
               .ExpenseEmployeeCode = Me.ResponsePersonOutCode
               .IncomeEmployeeCode = Me.ResponsePersonInCode
               .AnalyticGroup1 = Me.AnalyticGroup1
               .AnalyticGroup2 = Me.AnalyticGroup2
               .Comment = Me.Comment
               .Specification = New List(Of Exchange.MTExpenseSpecificationRow)
               For Each Row In Me.QWList
                   GridRow = New Exchange.MTExpenseSpecificationRow
                   With GridRow
                       .MTCode = Row.MTCode
                       .Quantity = Row.Quantity
                       .Amount = Row.Summa
                       .ExpenseMethod = Row.ExpenseMethod
                       .PartyMethod = Row.PartyMethod
                   End With
                   doc.Specification.Add(GridRow)
               Next
               .IsDraft = Me.IsDraftOrDeleted
               .IsDeleted = Me.IsDeleted
               .DocHasSystemEntries = Me.EntryState.Inlist(EntryStates.SystemGenerated_Processed, EntryStates.SystemGenerated_Draft)
               .ManualEntriesList = Me.GetManualEntriesList
           End With
           Return New QuataVik.Core.Exchange.ExchangeBase() {doc}
       End Function

       ''' <summary>
       ''' Produces one entry that debits and credits the same off-balance account for the list
       ''' total, in the national currency on both sides. An analytic is filled only when the
       ''' account requires it. For example, an account with Analytic1 True and Analytic2 False gets
       ''' AnalyticGroup1 and "" on both sides, and an account that is not found gets no analytics
       ''' at all.
       ''' </summary>
       Public Overrides Function GenerateSystemEntries() As List(Of EntriesEngine.EntriesRow)
           Const entryOp = "M"
           Dim entries = New List(Of EntriesEngine.EntriesRow)

           Dim qwoffBal As String = BOS.Params.QWOffBalanceAcc
           Dim qwOffAcc = BOS.Cache.Accounts.GetAccountByCode(qwoffBal, True)
           Dim qwSumm As Decimal = CalcQWListSumm()

           entries.Add(New EntriesEngine.EntriesRow(Me) With {
                   .SyntAccountCodeDb = qwoffBal, .PartCodeDb = "",
                   .Analytic1CodeDb = If(qwOffAcc IsNot Nothing AndAlso qwOffAcc.Analytic1, Me.AnalyticGroup1, ""),
                   .Analytic2CodeDb = If(qwOffAcc IsNot Nothing AndAlso qwOffAcc.Analytic2, Me.AnalyticGroup2, ""),
                   .CurrCodeDb = BOS.NCC,
                   .SyntAccountCodeCr = qwoffBal, .PartCodeCr = "",
                   .Analytic1CodeCr = .Analytic1CodeDb,
                   .Analytic2CodeCr = .Analytic2CodeDb,
                   .CurrCodeCr = BOS.NCC,
                   .SummNCC = qwSumm,
                   .SummCurr = qwSumm,
                   .Comment = Me.Comment, .Op = entryOp, .IsSystemGenerated = True
                   })
           Return entries
       End Function
End Class
