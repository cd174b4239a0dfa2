' Keeps a document that spreads an extra expense, with optional VAT, over the material rows of a
' base incoming-materials document, then posts the result through MTEngine and accounting entries.
' Store does most of the work. It checks the base document, rebuilds or re-resolves the row list
' and distributes the amount through RefreshMTList and DistributeSumm. It then creates one
' MTEngine transaction per included row, writes the rows through stored procedures and calls the
' base Store last. GenerateSystemEntries reads back the engine's cost rows for this ISN and turns
' them into debit entries against the supplier account, plus balancing, VAT and prepayment-netting
' entries. Load, FillBody and ParseBody move the header through the document body and the rows
' through their own table, and ReloadCaches sets the state flags that the row validators use.
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.MTEngine.ContextValues
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Accountant.BusinessObjects.AccountantObjects
Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects.Resources


''' <summary>
''' Summ has two roles, chosen by DistrType. With "1" it is an input that is divided among the
''' included rows. With "2" each row's DistributedSumma is the input, and Summ is derived from their
''' total.
''' </summary>
Public Class MTOverheadExp

    Inherits Document

    Public Overrides Sub Store(ByVal sr As StoreRequest)

        'remove all illegal or unknown chars
        MyBase.RemoveIllegalChars()

        ' Prepares the engine before the DeleteTrans, CheckParamValues, OverheadExpense and
        ' UpdateMTHIRows calls further down.
        MTEngine.Initialize()

        ' Stays -1 unless a posting branch below resolves SupplierCode. It is passed to
        ' OverheadExpense and UpdateMTHIRows.
        Dim partId As Integer = -1
        ' Numbers RowNum and RowID when rows are built from old data in convert mode. It is reset
        ' to 0 before the rows are written to the database.
        Dim rowNum As Int16 = 0

        ' A base document is required in every mode, because the rows and their amounts come from
        ' it.
        If Me.BaseISN = Guid.Empty Then
            Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, Core.Resources.BaseDoc))
        End If

        Dim BaseDoc As Document = BOS.CS.LoadDocument(Me.BaseISN, False)
        If BaseDoc Is Nothing Then
            Throw New ASException(Core.Resources.BaseDocNotExist)
        End If

        ' A document being posted cannot rest on a base that is a draft or deleted. Saving as a
        ' draft skips this check.
        If Not sr.MakeDraft AndAlso BaseDoc.IsDraftOrDeleted Then
            If BaseDoc.IsDeleted Then
                Throw New ASException(Core.Resources.ErrBaseDocDeletedState)
            Else
                Throw New ASException(Core.Resources.BaseDocIsDraft)
            End If
        End If

        If Not BOS.ConvertMode Then
            ' Rejects a DocDate outside the working period. This check runs only outside convert
            ' mode.
            BOS.CS.CheckWorkingPeriod(Me.DocDate, True, "Date")

            ' Only editable documents (new, draft or deleted) re-resolve material ids. A posted
            ' document keeps its stored rows.
            If StateNewOrDraftOrDeleted Then
                BOS.Cache.QntUnits.ReloadIfNecessary()
                BOS.Cache.Materials.ReloadIfNecessary()

                Dim mt As MaterialsCacheRow = Nothing

                'purpose : renew MTID based on - MTCode
                '	and	fill unitFraction
                For Each Row As MTOverheadExpSpecificationRow In Me.MTList
                    ' MTID is looked up again from MTCode, so a code edited on a row takes effect.
                    ' The cache row returned through mt supplies the unit whose Fraction flag is
                    ' copied below.
                    Row.MTID = modDocs.GetMaterialIdFromCode(BOS, Row.MTCode, mt, False)
                    If mt IsNot Nothing Then
                        Dim mtUnit As QntUnitsRow = BOS.Cache.QntUnits.GetQntUnitByCode(mt.Unit, False)
                        If mtUnit IsNot Nothing Then
                            ' UnitFraction decides in ValidateQuantity whether a non-integer
                            ' quantity is allowed.
                            Row.UnitFraction = mtUnit.Fraction
                        End If
                    End If
                Next
            End If

            'refreshing of MT allocations list
            If BOS.ServiceMode OrElse (Me.IsDraft AndAlso Not sr.MakeDraft) Then
                ' In service mode, or when a draft is being posted, the list is rebuilt from the
                ' base document's current rows, and Summ and SummVAT are recomputed.
                RefreshMTList(BaseDoc)
            End If

            ' OverheadExpDate is nullable. When it is Nothing, the lifted comparison yields
            ' Nothing, which If treats as False, so a missing date passes this check.
            If Me.DocDate < Me.OverheadExpDate Then
                Throw New ASException(Resources.MTOvExpDateValidate)
            End If

            ' VAT type "1" requires a nonzero VAT amount before posting. Drafts may leave it at
            ' zero.
            If VATType = "1" AndAlso SummVAT = 0 AndAlso Not sr.MakeDraft Then
                Throw New ASException(Resources.ValidSummaVAT, "SummVAT")
            End If
        Else
            ' In convert mode the rows come from the old body list read by ParseBody. allIncludes
            ' stays True only while every old row seen so far is included. It also stays True when
            ' there are no old rows.
            Dim allIncludes As Boolean = True

            'Get Includes column value from Old Includes's
            For Each oldRow As MTOverheadExpSpecificationRowOld In MTListOld
                Dim curRow As MTOverheadExpSpecificationRow = New MTOverheadExpSpecificationRow(Me)
                curRow.MTCode = oldRow.MTCode
                curRow.Include = oldRow.Include
                If allIncludes Then
                    ' Once one excluded row sets this to False, the If above stops any later row
                    ' from setting it back.
                    allIncludes = oldRow.Include
                End If
                curRow.MTName = oldRow.MTName
                curRow.Quantity = oldRow.Quantity
                curRow.Summa = oldRow.Summa
                curRow.SyntAcc = oldRow.SyntAcc
                curRow.RowNum = rowNum
                curRow.RowID = rowNum
                curRow.UnitBrief = oldRow.UnitBrief
                ' The distributed amount is the cost increase times the quantity. For example,
                ' Cost 10, NewCost 12 and Quantity 5 give (12 - 10) × 5 = 10.00.
                curRow.DistributedSumma = ((oldRow.NewCost - oldRow.Cost) * oldRow.Quantity).RoundAs(2)
                ' Old rows carry no coefficient, so 1 is used, which matches the row field's
                ' default.
                curRow.Coeff = 1
                MTList.Add(curRow)
                rowNum += 1S
            Next

            ' The list becomes user-editable when at least one old row was excluded, so
            ' RefreshMTList later keeps those Include choices.
            Me.AllowMTListEdit = Not allIncludes
            BOS.Cache.QntUnits.ReloadIfNecessary()
            BOS.Cache.Materials.ReloadIfNecessary()

            Dim mt As MaterialsCacheRow = Nothing
            Dim newMatDoc As Material = Nothing
            For Each Row As MTOverheadExpSpecificationRow In MTList
                Row.MTID = modDocs.GetMaterialIdFromCode(BOS, Row.MTCode, mt, False)
                If mt IsNot Nothing Then
                    Dim mtUnit As QntUnitsRow = BOS.Cache.QntUnits.GetQntUnitByCode(mt.Unit, False)
                    If mtUnit IsNot Nothing Then
                        Row.UnitFraction = mtUnit.Fraction
                    End If
                Else
                    'if does not exist then create a new material
                    Row.MTID = GetNewMaterialDocument(BOS, Row.MTCode, Row.MTName, String.Empty, newMatDoc)
                    Row.UnitFraction = newMatDoc.UnitFraction
                    'after creation of a new material doc itemNum cache is to be deleted
                    BOS.Cache.Materials.ReloadIfNecessary()
                End If
            Next

        End If

        ' At least one row must be included, otherwise no row can carry the expense.
        Dim AllowFilledRows As Boolean = False
        For Each Row As MTOverheadExpSpecificationRow In MTList

            If Row.Include Then
                AllowFilledRows = True
                Exit For
            End If
        Next

        If Not AllowFilledRows Then
            Throw New ASException(Core.Resources.ValidateAllocation)
        End If
        'list validation
        If Not BOS.ConvertMode Then
            If StateNewOrDraftOrDeleted Then
                ' Row validation runs only for editable documents. It uses the validators
                ' registered by the row class.
                DocumentGridRow.ValidateList(MTList, Nothing, False)
            End If
        End If
        'system generated entries
        If sr.RegenerateEntries AndAlso ValidateOnRegenerateSystemEntries(sr) Then
            ' Entries are generated into a separate list first. SetNewEntryList then resets the
            ' document's entries, and the loop refills them.
            Dim newEntries As List(Of EntriesEngine.EntriesRow) = GenerateSystemEntries()
            SetNewEntryList()
            For Each en As EntriesEngine.EntriesRow In newEntries
                AddNewEntry(en)
            Next
        End If

        ' When ProcessStoreMode returns True the store ends here, before any of the database
        ' writes below and before MyBase.Store.
        If ProcessStoreMode(sr) Then
            Exit Sub
        End If

        If Not BOS.ConvertMode Then
            ' A new order number is taken for an unsaved document, or when DocDate differs from
            ' OldDocDate.
            If Not StoredInDb OrElse (Me.DocDate <> OldDocDate) Then
                Me.DocOrderNum = GetDocOrderNum()
            End If
        End If

        If StoredInDb AndAlso StateNewOrDraftOrDeleted Then
            ' Clears this ISN's stored rows so the insert loop further down starts from an empty
            ' list. That loop runs under the same editable-state condition, so posted documents
            ' keep their rows.
            DeleteMTOverheadExpList()
        End If

        'delete DB trans from DraftToDoc
        If sr.MakeDraft AndAlso Not IsDraftOrDeleted AndAlso StoredInDb Then
            ' Turning a stored, posted document back into a draft removes its MT engine
            ' transactions.
            MTEngine.DeleteTrans(True)
        End If

        If Not BOS.ConvertMode AndAlso Not sr.MakeDraft Then
            If Not StoredInDb OrElse IsDraftOrDeleted Then
                ' Before the first posting (new, draft or deleted), the store is refused when
                ' operations with the base document's party exist for this date. The message names
                ' the base document and its date.
                If modDocs.ExistOpsWithPartyForMTOverheadExpDoc(BOS, Me.DocDate, Me.BaseISN) Then
                    Dim mD As Document = Me.BOS.CS.LoadDocument(Me.BaseISN, False)
                    Throw New ASException(
                        String.Format(
                            Resources.ValidateMTOverhedExpDocStore,
                            "(" & Me.BOS.CS.GetPartyDocDescription(mD.DocType, mD.DocNum) & ", " & Core.Resources.DateShort & " " & mD.DocDate.FormatDDMMYY & ")"))

                End If
            End If
        End If

        ' Starts in document currency. It is converted to national currency below when CurrCode
        ' differs from NCC.
        Dim SummaVAT = Me.SummVAT
        Dim dblRowVAT As Decimal = Decimal.Zero
        Dim dblSumVAT As Decimal = Decimal.Zero
        ' Index of the included row that absorbs the VAT rounding remainder.
        Dim counter As Integer = 0
        'making trans
        If Not sr.MakeDraft AndAlso IsDraftOrDeleted Then
            If MTList.Count <> 0 AndAlso Not BOS.ConvertMode Then
                Dim bResult As Boolean = False
                Dim supplierPartner As Partner = Nothing
                ' The supplier's partner id, passed to every OverheadExpense call.
                partId = modDocs.GetPartnerIDFromPartnerCode(BOS, Me.SupplierCode, supplierPartner)

                MTEngine.CheckParamValues(Me.Storage, Me.CurrCode)
                Dim distrSummaVAT As Decimal = 0D
                ' With VAT type "1", distrSummaVAT totals DistributedSumma over the included rows,
                ' and counter ends at the last included index.
                If VATType = "1" Then
                    For i As Int32 = 0 To MTList.Count - 1 STEP 1
                        If MTList(i).Include Then
                            distrSummaVAT += MTList(i).DistributedSumma
                            counter = i
                        End If
                    Next
                End If
                If Me.CurrCode <> Me.BOS.NCC Then
                    ' For example, SummVAT 50 at rate 400 and base 1 gives 50 × 400 / 1 = 20000.00
                    ' in national currency.
                    SummaVAT = (Me.SummVAT * Me.CurrExChngRate / Me.CurrExChngBase).RoundAs(2)
                End If
                'making trans
                For i As Integer = 0 To MTList.Count - 1
                    Dim locRow1 As MTOverheadExpSpecificationRow = Me.MTList.Item(i)
                    If locRow1.Include Then
                        If i = counter Then
                            ' The last included row takes the rest of the VAT, so the row amounts
                            ' add up to SummaVAT exactly. For example, 10 split over three equal
                            ' rows gives 3.33, 3.33 and 10 - 6.66 = 3.34.
                            dblRowVAT = SummaVAT - dblSumVAT
                        Else
                            If distrSummaVAT <> 0D Then
                                ' Other rows get VAT in proportion to their share of the
                                ' distributed total, rounded to two places.
                                dblRowVAT = CDec((locRow1.DistributedSumma / distrSummaVAT) * SummaVAT).RoundAs(2)
                            End If
                            dblSumVAT += dblRowVAT
                        End If
                        ' With IncludeVATInCost, the row's VAT is added to the cost amount and the
                        ' VAT argument is zero. Otherwise the VAT is passed separately. bResult
                        ' becomes True if any call returns True.
                        If MTEngine.OverheadExpense(
                            BaseISN,
                            locRow1.MTID, Me.Storage,
                            locRow1.SyntAcc, locRow1.Quantity,
                            locRow1.DistributedSumma + If(Me.IncludeVATInCost, dblRowVAT, 0D),
                            If(Me.IncludeVATInCost, 0D, dblRowVAT), locRow1.RowID, partId, locRow1.RowID, "O") = True Then bResult = True
                    End If
                Next
                If Not bResult Then
                    ' Raised when no included row's OverheadExpense call returned True.
                    Throw New ASException(Resources.ValidateRemForOverheadExp)
                End If
            End If
        Else
            ' Covers new or already-posted documents being stored as posted. A store that makes a
            ' draft writes no transactions.
            If Not sr.MakeDraft AndAlso MTList.Count <> 0 AndAlso Not BOS.ConvertMode Then
                Dim supplierPartner As Partner = Nothing
                partId = modDocs.GetPartnerIDFromPartnerCode(BOS, Me.SupplierCode, supplierPartner)
                ' A new document gets its transactions built the same way as in the draft-posting
                ' branch above.
                If Not StoredInDb Then
                    Dim bResult As Boolean = False

                    MTEngine.CheckParamValues(Me.Storage, Me.CurrCode)
                    Dim distrSummaVAT As Decimal = 0D

                    If VATType = "1" Then
                        For i As Int32 = 0 To MTList.Count - 1 STEP 1
                            If MTList(i).Include Then
                                distrSummaVAT += MTList(i).DistributedSumma
                                counter = i
                            End If
                        Next
                    End If
                    If Me.CurrCode <> Me.BOS.NCC Then
                        SummaVAT = (Me.SummVAT * Me.CurrExChngRate / Me.CurrExChngBase).RoundAs(2)
                    End If
                    'making trans
                    For i As Integer = 0 To MTList.Count - 1
                        Dim locRow1 As MTOverheadExpSpecificationRow = MTList.Item(i)
                        If locRow1.Include Then
                            If i = counter Then
                                dblRowVAT = SummaVAT - dblSumVAT
                            Else
                                If distrSummaVAT <> 0D Then
                                    dblRowVAT = CDec((locRow1.DistributedSumma / distrSummaVAT) * SummaVAT).RoundAs(2)
                                End If
                                dblSumVAT += dblRowVAT
                            End If
                            If MTEngine.OverheadExpense(
                                BaseISN,
                                locRow1.MTID, Me.Storage,
                                locRow1.SyntAcc, locRow1.Quantity,
                                locRow1.DistributedSumma + If(Me.IncludeVATInCost, dblRowVAT, 0D),
                                If(Me.IncludeVATInCost, 0D, dblRowVAT), locRow1.RowID, partId, locRow1.RowID, "O") = True Then bResult = True
                        End If
                    Next
                    If Not bResult Then
                        Throw New ASException(Resources.ValidateRemForOverheadExp)
                    End If
                Else
                    ' A stored, posted document keeps its transactions. Only UpdateMTHIRows is
                    ' called, with the current supplier partner id.
                    MTEngine.UpdateMTHIRows(partId, "")
                End If
            End If
        End If


        'storing doc
        If MTList.Count <> 0 Then
            If StateNewOrDraftOrDeleted Then
                ' RowNum is renumbered 0, 1, 2 and so on in list order when written, regardless of
                ' each row's own RowNum.
                rowNum = 0
                For Each row As MTOverheadExpSpecificationRow In MTList
                    Using sqlCom1 As New SqlCommand
                        sqlCom1.Connection = BOS.Connection
                        sqlCom1.CommandType = CommandType.StoredProcedure
                        ' One command per row. The parameter types mirror the stored procedure,
                        ' and Acc is sized to 12 characters.
                        sqlCom1.CommandText = "asp_addMTOverheadExpList"

                        With sqlCom1
                            .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = Me.ISN
                            .Parameters.Add("@Include", SqlDbType.Bit).Value = row.Include
                            .Parameters.Add("@RowNum", SqlDbType.SmallInt).Value = rowNum
                            .Parameters.Add("@MTID", SqlDbType.Int).Value = row.MTID
                            .Parameters.Add("@Quantity", SqlDbType.Money).Value = row.Quantity
                            .Parameters.Add("@Summa", SqlDbType.Money).Value = row.Summa
                            .Parameters.Add("@DistrSumma", SqlDbType.Money).Value = row.DistributedSumma
                            .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = row.SyntAcc
                            .Parameters.Add("@RowID", SqlDbType.Int).Value = row.RowID
                            .Parameters.Add("@Coeff", SqlDbType.SmallMoney).Value = row.Coeff
                            rowNum += 1S
                            .ExecuteNonQuery()
                        End With
                    End Using
                Next
            End If
        End If

        ' For DistrType "2", Summ is derived back into document currency from the row total. For
        ' example, 4000 at rate 400 and base 1 gives Summ 10.
        If DistrType = "2" Then 'Տեղակայում ըստ նյութական արժեքի
            Dim listSumm As Decimal = CalcMTListSumm()
            Summ = (listSumm / Me.CurrExChngRate * Me.CurrExChngBase).RoundAs(2)
        End If

        ' Called last, so the header and body are saved after the rows and transactions.
        MyBase.Store(sr)
    End Sub

    ''' <summary>
    ''' Rebuilds MTList from the base income document's rows, then recomputes the distribution, Summ
    ''' and SummVAT. Row amounts are brought into national currency with the base document's own
    ''' rate and base, not this document's.
    ''' </summary>
    Private Sub RefreshMTList(ByVal BaseMTIncomeDoc As MTIncomeGE)
        Dim mtList As New List(Of MTOverheadExpSpecificationRow)
        Dim curMaterial As MaterialsCacheRow = Nothing
        For Each row As MTIncome.MTIncomeSpecificationRow In BaseMTIncomeDoc.MTList
            Dim curRow As New MTOverheadExpSpecificationRow(Me)
            With curRow
                .MTCode = row.MTCode
                .MTID = row.MTID
                .MTName = row.MTName
                .UnitBrief = row.UnitBrief
                .UnitFraction = row.UnitFraction
                .Quantity = row.Quantity
                ' When the base document has VAT type "2" and the row is marked VAT, the VAT part
                ' is removed before conversion. Distribution then works on amounts without VAT.
                If BaseMTIncomeDoc.VATType = "2" AndAlso row.VAT Then
                    .Summa = ((row.Summa - BOS.CS.CalcVATAmountByType(row.Summa, "2", 2)) * BaseMTIncomeDoc.CurrExChngRate / BaseMTIncomeDoc.CurrExChngBase).RoundAs(2)
                Else
                    .Summa = (row.Summa * BaseMTIncomeDoc.CurrExChngRate / BaseMTIncomeDoc.CurrExChngBase).RoundAs(2)
                End If
                ' Starts at zero. DistributeSumm or the preserved user values fill it later.
                .DistributedSumma = 0
                .SyntAcc = row.SyntAcc
                .RowID = row.RowID
                ' Rows from the base document are included by default.
                .Include = True
                curMaterial = BOS.Cache.Materials.GetMaterialByID(row.MTID, False)
                If curMaterial IsNot Nothing Then
                    ' Coeff comes from the material cache. If the material is not found, the row
                    ' keeps the default coefficient of 1.
                    .Coeff = curMaterial.Coeff
                End If
            End With
            mtList.Add(curRow)
        Next

        ' When the list is editable, new rows are matched to the current list by both RowID and
        ' MTID. A match keeps the user's Include flag, plus the hand-entered amount for DistrType
        ' "2". A base row with no match is added excluded, with zero amount.
        If Me.AllowMTListEdit Then
            For Each newRow As MTOverheadExpSpecificationRow In mtList
                Dim oldRow As MTOverheadExpSpecificationRow = Me.MTList.Find(Function(x As MTOverheadExpSpecificationRow) x.RowID = newRow.RowID AndAlso x.MTID = newRow.MTID)
                If oldRow IsNot Nothing Then
                    newRow.Include = oldRow.Include
                    If Me.DistrType = "2" Then
                        newRow.DistributedSumma = oldRow.DistributedSumma
                    End If
                Else
                    newRow.Include = False
                    newRow.DistributedSumma = 0
                End If
            Next
        End If

        ' The rebuilt list replaces the old one only after the merge above, which still reads the
        ' old list.
        Me.MTList = mtList
        If Me.DistrType = "1" Then
            ' DistrType "1": the header amount is spread over the included rows.
            DistributeSumm()
        End If
        If Not BOS.ConvertMode AndAlso Me.DistrType = "2" Then
            Dim listSumm As Decimal = CalcMTListSumm()
            ' DistrType "2": the header amount follows from the rows instead.
            Me.Summ = (listSumm / Me.CurrExChngRate * Me.CurrExChngBase).RoundAs(2)
        End If

        If Me.VATType = "1" Then
            ' SummVAT is recomputed from Summ for VAT type "1" and cleared for any other type.
            ' This overwrites any value entered earlier.
            Me.SummVAT = Me.BOS.CS.CalcVATAmountByType(Me.Summ, Me.VATType, 2)
        Else
            Me.SummVAT = 0
        End If
    End Sub

    ''' <summary>
    ''' Spreads Summ, converted to national currency, over the included rows. The weight is Summa
    ''' for DistrSumBy "1", Quantity for "2" and Quantity × Coeff for any other value. Each share is
    ''' rounded to two places, and the rounding difference goes to the last included row. For
    ''' example, 100 over three included rows of quantity 1 with "2" gives 33.33, 33.33 and 33.34.
    ''' </summary>
    Private Sub DistributeSumm()
        Dim SummaList As Decimal = (Me.Summ * Me.CurrExChngRate / Me.CurrExChngBase).RoundAs(2)
        Dim DistSummaCtrl As Decimal = 0
        Dim DistrSummaBase As Decimal = 0
        Dim QntBase As Decimal = 0
        Dim DistrSummaNew As Decimal = 0
        For Each row As MTOverheadExpSpecificationRow In MTList
            If row.Include Then
                If DistrSumBy = "1" Then
                    DistrSummaBase += row.Summa
                ElseIf DistrSumBy = "2" Then
                    QntBase += row.Quantity
                Else
                    QntBase += (row.Quantity * row.Coeff)
                End If
            End If

            ' With nothing to distribute, every row is zeroed in this same pass, and the method
            ' stops just below.
            If SummaList = 0 Then
                row.DistributedSumma = 0
            End If
        Next

        If SummaList = 0 Then Exit Sub

        ' If the chosen weight totals zero (for example, every included row has quantity 0), every
        ' row gets 0 here. The remainder step below then gives the whole amount to the last
        ' included row.
        If DistrSummaBase <> 0 OrElse QntBase <> 0 Then
            For Each row As MTOverheadExpSpecificationRow In MTList
                If row.Include Then
                    If DistrSumBy = "1" Then
                        If DistrSummaBase <> 0 Then
                            row.DistributedSumma = CDec((row.Summa / DistrSummaBase) * SummaList).RoundAs(2)
                        End If
                    ElseIf DistrSumBy = "2" Then
                        If QntBase <> 0 Then
                            row.DistributedSumma = CDec((row.Quantity / QntBase) * SummaList).RoundAs(2)
                        End If
                    Else
                        If QntBase <> 0 Then
                            row.DistributedSumma = CDec((row.Quantity * row.Coeff / QntBase) * SummaList).RoundAs(2)
                        End If
                    End If
                    DistSummaCtrl += row.DistributedSumma
                Else
                    ' Excluded rows always end at zero.
                    row.DistributedSumma = 0
                End If
            Next
        Else
            For Each row As MTOverheadExpSpecificationRow In MTList
                row.DistributedSumma = 0
            Next
        End If

        ' The rounding remainder. For 100 over three equal shares it is 100 - 99.99 = 0.01.
        DistrSummaNew = SummaList - DistSummaCtrl

        If DistrSummaNew <> 0 Then
            ' Searches from the end so the remainder lands on the last included row. If no row is
            ' included, nothing receives it.
            For i = MTList.Count - 1 To 0 Step -1
                If MTList(i).Include Then
                    MTList(i).DistributedSumma += DistrSummaNew
                    Exit Sub
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Totals DistributedSumma over every row without checking Include. The result is in national
    ''' currency, as DistributeSumm produces it.
    ''' </summary>
    Private Function CalcMTListSumm() As Decimal
        Dim calcSumm As Decimal = 0
        For Each row As MTOverheadExpSpecificationRow In MTList
            calcSumm += row.DistributedSumma
        Next

        Return calcSumm
    End Function

    ''' <summary>
    ''' A full delete also removes this ISN's stored rows before the base delete runs.
    ''' </summary>
    Public Overrides Sub Delete(Optional ByVal IsFullDelete As Boolean = False)
        If IsFullDelete Then
            DeleteMTOverheadExpList()
        End If

        MyBase.Delete(IsFullDelete)
    End Sub


    ''' <summary>
    ''' Builds a new unsaved document with the same header values and copies of the rows. Entries
    ''' are copied only when the CopyDocumentEntries parameter is set and this document has stored
    ''' entries that were edited by hand.
    ''' </summary>
    Friend Overrides Function Clone() As Document
        Dim result As New MTOverheadExp(Me.BOS)
        With result
            .DocDate = Me.DocDate
            .CurrCode = Me.CurrCode 'Արժույթ
            .CurrExChngRate = Me.CurrExChngRate 'Փոխարժեք
            .CurrExChngBase = Me.CurrExChngBase 'Բազայի քանակ
            .SupplierCode = Me.SupplierCode 'Մատակարարի կոդը
            .SupplierSyntAcc = Me.SupplierSyntAcc 'Մատակարարի հաշիվ
            .PrePaymentSyntAcc = Me.PrePaymentSyntAcc 'Նախավճարի հաշիվ
            .VATSyntAcc = Me.VATSyntAcc 'ԱԱՀ-ի հաշիվ
            .AnalyticGroup1 = Me.AnalyticGroup1 'Վերլուծական խումբ 1
            .AnalyticGroup2 = Me.AnalyticGroup2 'Վերլուծական խումբ 2
            .InvoiceNumber = Me.InvoiceNumber 'Կից ապրանքագրի թիվ
            .InvoiceDate = Me.InvoiceDate 'Կից ապրանքագրի ամսաթիվ
            .DistrType = Me.DistrType 'Տեղակայման տեսակ
            .OverheadExpType = Me.OverheadExpType
            .VATType = Me.VATType 'ԱԱՀ-ի տեսակը
            .IncludeVATInCost = Me.IncludeVATInCost 'ԱԱՀ մասը ներառել ինքնարժեքի մեջ
            .SummVAT = Me.SummVAT 'ԱԱՀ-ի գումարը
            .Storage = Me.Storage 'Պահեստի կոդ
            .DistrSumBy = Me.DistrSumBy 'Տեղակայել ըստ՝
            .Summ = Me.Summ 'Բաժանել գումարը
            .BaseISN = Me.BaseISN 'Մուտքագրման փաստաթղթի ISN
            .Comment = Me.Comment 'Նկարագրություն
            .AllowMTListEdit = Me.AllowMTListEdit

            Dim mtCol As List(Of MTOverheadExpSpecificationRow) = Me.MTList

            For Each originalRow As MTOverheadExpSpecificationRow In mtCol
                Dim clonedRow As New MTOverheadExpSpecificationRow(result)
                ' clonedRow is created with result as its owner, and originalRow.Clone fills its
                ' values.
                originalRow.Clone(clonedRow)
                result.MTList.Add(clonedRow)
            Next

            'Clone Entries
            If BOS.Params.CopyDocumentEntries Then
                If Me.EntryState = EntryStates.ManualEdited AndAlso Me.GetStoredEntriesList.Count > 0 Then
                    For Each entry As EntriesEngine.EntriesRow In Me.GetStoredEntriesList
                        .AddNewEntry(entry.Clone(result))
                    Next
                End If
            End If

        End With
        Return result

    End Function

    ''' <summary>
    ''' Removes the stored rows for this ISN through asp_deleteMTOverheadExpList. Store calls it
    ''' before re-inserting rows, and Delete calls it on a full delete.
    ''' </summary>
    Private Sub DeleteMTOverheadExpList()
        Using sqlCom As New SqlCommand()
            sqlCom.Connection = BOS.Connection
            sqlCom.CommandType = CommandType.StoredProcedure
            sqlCom.CommandText = "asp_deleteMTOverheadExpList"
            With sqlCom
                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = Me.ISN
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Builds the system entries from the MT engine's cost rows for this ISN. It first makes one
    ''' debit per cost row against the supplier account. It then adds a balancing entry for the gap
    ''' between the document total and those costs, a VAT entry when VAT stays out of cost, and a
    ''' prepayment-netting entry. MTAmount and MTAmountCurr collect the total credited in national
    ''' and document currency, and that total caps the netting amount at the end.
    ''' </summary>
    Public Overrides Function GenerateSystemEntries() As List(Of EntriesEngine.EntriesRow)

        Dim entries As New List(Of EntriesEngine.EntriesRow)


        'var for verifying whether Acc partTj is required
        Dim partTj As AccountsCacheRow

        Dim MTAmount As Decimal = 0
        Dim MTAmountCurr As Decimal = 0
        Dim curRowAmount As Decimal = 0
        Dim curRowAmountCurr As Decimal = 0
        Dim SumCreditTotalCurr As Decimal = 0
        Dim SumCreditTotalNCC As Decimal = 0


        Dim SupplierAccAn1 As String = ""
        Dim SupplierAccAn2 As String = ""
        Dim SupplierVATAccAn1 As String = ""
        Dim SupplierVATAccAn2 As String = ""
        Dim SupplierAccPartCode As String = ""
        Dim SupplierAccPartCodeVAT As String = ""

        BOS.Cache.Accounts.ReloadIfNecessary()
        ' Each party or analytic code of the supplier account is filled only when the account's
        ' chart row requires it (Ident, Analytic1, Analytic2). Otherwise it stays empty.
        partTj = BOS.Cache.Accounts.GetAccountByCode(Me.SupplierSyntAcc.Trim, False)

        If partTj IsNot Nothing Then
            If partTj.Ident Then SupplierAccPartCode = Me.SupplierCode.Trim
            If partTj.Analytic1 Then SupplierAccAn1 = Me.AnalyticGroup1.Trim
            If partTj.Analytic2 Then SupplierAccAn2 = Me.AnalyticGroup2.Trim
        End If

        'Verification for VATSyntAcc
        partTj = BOS.Cache.Accounts.GetAccountByCode(Me.VATSyntAcc.Trim, False)

        ' Same rule for the VAT account. The codes go into separate variables because only the VAT
        ' entry uses them.
        If partTj IsNot Nothing Then
            If partTj.Ident Then SupplierAccPartCodeVAT = Me.SupplierCode.Trim
            If partTj.Analytic1 Then SupplierVATAccAn1 = Me.AnalyticGroup1.Trim
            If partTj.Analytic2 Then SupplierVATAccAn2 = Me.AnalyticGroup2.Trim
        End If

        Using sqlComm As New SqlClient.SqlCommand
            With sqlComm
                .Connection = BOS.Connection
                .CommandText =
                    "SELECT H.fACC, H.fCOSTSUMM, " &
                    "C.fANALYTIC1, C.fANALYTIC2 " &
                    "FROM MTHI AS H JOIN CHARTOFACC AS C ON H.fACC = C.fACC " &
                    "WHERE fBASE = @ISN ORDER BY fTRANS "
                ' Reads the cost rows whose fBASE is this ISN, in transaction order. They are
                ' joined to the chart of accounts to learn whether each debit account takes
                ' analytics.
                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = Me.ISN

                Using read As SqlClient.SqlDataReader = .ExecuteReader
                    Dim fACC As Int32 = read.GetOrdinal("fACC")
                    Dim fCOSTSUMM As Int32 = read.GetOrdinal("fCOSTSUMM")
                    Dim fANALYTIC1 As Int32 = read.GetOrdinal("fANALYTIC1")
                    Dim fANALYTIC2 As Int32 = read.GetOrdinal("fANALYTIC2")

                    Dim SyntAccCode As String
                    Dim Analytic1Code As String
                    Dim Analytic2Code As String

                    While read.Read
                        curRowAmount = read.GetDecimal(fCOSTSUMM)
                        ' Converts the cost back to document currency. For example, 20000 at rate
                        ' 400 and base 1 gives 50.00.
                        curRowAmountCurr = (curRowAmount * Me.CurrExChngBase / Me.CurrExChngRate).RoundAs(2)
                        MTAmount += curRowAmount
                        MTAmountCurr += curRowAmountCurr

                        SyntAccCode = read.GetString(fACC).Trim

                        ' The debit analytics get the document's groups only when that row's
                        ' account requires them.
                        If read.GetBoolean(fANALYTIC1) Then
                            Analytic1Code = Me.AnalyticGroup1.Trim
                        Else
                            Analytic1Code = ""
                        End If

                        If read.GetBoolean(fANALYTIC2) Then
                            Analytic2Code = Me.AnalyticGroup2.Trim
                        Else
                            Analytic2Code = ""
                        End If
                        'Adding new EntanglementsRow
                        entries.Add(New EntriesEngine.EntriesRow(Me) With
                        {
                            .SyntAccountCodeDb = SyntAccCode,
                            .PartCodeDb = "",
                            .Analytic1CodeDb = Analytic1Code,
                            .Analytic2CodeDb = Analytic2Code,
                            .CurrCodeDb = BOS.NCC,
                            .SyntAccountCodeCr = Me.SupplierSyntAcc.Trim,
                            .PartCodeCr = SupplierAccPartCode,
                            .Analytic1CodeCr = SupplierAccAn1,
                            .Analytic2CodeCr = SupplierAccAn2,
                            .CurrCodeCr = Me.CurrCode,
                            .SummNCC = curRowAmount,
                            .SummCurr = curRowAmountCurr,
                            .Comment = Me.Comment,
                            .Op = "M",
                            .IsSystemGenerated = True
                        })
                    End While
                End Using
            End With
        End Using

        ' Applied to the cost entries before the balancing entry is appended.
        modDocs.CompactEntries(entries)

        ' Summ is refreshed from the rows here as well, so entries can be generated without a
        ' prior Store.
        If Me.DistrType = "2" Then 'Տեղակայում ըստ նյութական արժեքի
            Dim listSumm As Decimal = CalcMTListSumm()
            Me.Summ = (listSumm / Me.CurrExChngRate * Me.CurrExChngBase).RoundAs(2)
        End If

        Dim totalSumm = Me.Summ
        ' When VAT is included in cost, the VAT is part of the credited total.
        If Me.VATType = "1" AndAlso Me.IncludeVATInCost Then
            totalSumm += Me.SummVAT
        End If
        ' The gaps between the document total and the posted costs, in document and national
        ' currency. For example, a total of 100.00 against costs of 99.99 leaves 0.01.
        SumCreditTotalCurr = totalSumm - MTAmountCurr
        SumCreditTotalNCC = (totalSumm * Me.CurrExChngRate / Me.CurrExChngBase).RoundAs(2) - MTAmount
        'Adding new EntanglementsRow
        If Me.CurrCode = Me.BOS.NCC Then
            If SumCreditTotalNCC <> 0 OrElse SumCreditTotalCurr <> 0 Then
                entries.Add(New EntriesEngine.EntriesRow(Me) With
                {
                    .SyntAccountCodeDb = "",
                    .PartCodeDb = "",
                    .Analytic1CodeDb = "",
                    .Analytic2CodeDb = "",
                    .CurrCodeDb = BOS.NCC,
                    .SyntAccountCodeCr = Me.SupplierSyntAcc.Trim,
                    .PartCodeCr = SupplierAccPartCode,
                    .Analytic1CodeCr = SupplierAccAn1,
                    .Analytic2CodeCr = SupplierAccAn2,
                    .CurrCodeCr = Me.CurrCode,
                    .SummNCC = SumCreditTotalNCC,
                    .SummCurr = SumCreditTotalCurr,
                    .Comment = Me.Comment,
                    .Op = "M",
                    .IsSystemGenerated = True
                })
            End If
        Else
            If SumCreditTotalNCC <> 0 OrElse SumCreditTotalCurr <> 0 Then
                ' In a foreign currency, when only one of the two gaps is nonzero, it is folded
                ' into the last entry already in the list.
                If SumCreditTotalNCC = 0 OrElse SumCreditTotalCurr = 0 Then
                    'Analytics RoundUp
                    With entries(entries.Count - 1)
                        .SummNCC += SumCreditTotalNCC
                        .SummCurr += SumCreditTotalCurr
                    End With
                Else
                    'no analytics anymore
                    If SumCreditTotalNCC <= 1 Then
                        'Analytics RoundUp
                        With entries(entries.Count - 1)
                            ' A national-currency gap of at most 1 is also folded into the last
                            ' entry. A larger gap becomes its own entry below.
                            .SummNCC += SumCreditTotalNCC
                            .SummCurr += SumCreditTotalCurr
                        End With
                    Else
                        entries.Add(New EntriesEngine.EntriesRow(Me) With
                        {
                            .SyntAccountCodeDb = "",
                            .Analytic1CodeDb = "",
                            .Analytic2CodeDb = "",
                            .PartCodeDb = "",
                            .CurrCodeDb = BOS.NCC,
                            .SyntAccountCodeCr = Me.SupplierSyntAcc.Trim,
                            .PartCodeCr = SupplierAccPartCode,
                            .Analytic1CodeCr = SupplierAccAn1,
                            .Analytic2CodeCr = SupplierAccAn2,
                            .CurrCodeCr = Me.CurrCode,
                            .SummNCC = SumCreditTotalNCC,
                            .SummCurr = SumCreditTotalCurr,
                            .Comment = Me.Comment,
                            .Op = "M",
                            .IsSystemGenerated = True
                        })
                    End If
                End If
            End If
        End If

        ' After these lines, MTAmount and MTAmountCurr equal the full amount credited to the
        ' supplier.
        MTAmount += SumCreditTotalNCC
        MTAmountCurr += SumCreditTotalCurr

        ' Only expense type "1" can produce a VAT entry, and only with VAT type "1" and VAT kept
        ' out of cost.
        Select Case Me.OverheadExpType
            Case "1"
                If Me.VATType = "1" Then
                    If Not Me.IncludeVATInCost Then
                        curRowAmountCurr = Me.SummVAT
                        ' SummVAT is in document currency, so the national amount is derived with
                        ' the document's rate.
                        curRowAmount = (curRowAmountCurr * Me.CurrExChngRate / Me.CurrExChngBase).RoundAs(2)
                        MTAmount += curRowAmount
                        MTAmountCurr += curRowAmountCurr
                        ' Debits the VAT account with its own party and analytics, and credits the
                        ' supplier account.
                        entries.Add(New EntriesEngine.EntriesRow(Me) With
                        {
                            .SyntAccountCodeDb = Me.VATSyntAcc,
                            .PartCodeDb = SupplierAccPartCodeVAT,
                            .Analytic1CodeDb = SupplierVATAccAn1,
                            .Analytic2CodeDb = SupplierVATAccAn2,
                            .CurrCodeDb = BOS.NCC,
                            .SyntAccountCodeCr = Me.SupplierSyntAcc,
                            .PartCodeCr = SupplierAccPartCode,
                            .Analytic1CodeCr = SupplierAccAn1,
                            .Analytic2CodeCr = SupplierAccAn2,
                            .CurrCodeCr = Me.CurrCode,
                            .SummNCC = curRowAmount,
                            .SummCurr = curRowAmountCurr,
                            .Comment = Me.Comment,
                            .Op = "M",
                            .IsSystemGenerated = True
                        })
                    End If
                End If
        End Select

        'generating entanglements of prepayment account
        If Not String.IsNullOrWhiteSpace(Me.PrePaymentSyntAcc) AndAlso
           Not String.IsNullOrWhiteSpace(Me.SupplierSyntAcc) AndAlso
           Me.PrePaymentSyntAcc <> Me.SupplierSyntAcc Then

            ' Netting runs only when both accounts are given and differ. It moves the available
            ' prepayment onto the supplier account.
            Dim accAnalytic1Code As String = ""
            Dim accAnalytic2Code As String = ""
            Dim accPartCode As String = ""

            'verify accPrePaymentSyntAcc analytics
            partTj = BOS.Cache.Accounts.GetAccountByCode(Me.PrePaymentSyntAcc.Trim, False)

            If partTj IsNot Nothing Then
                If partTj.Ident Then accPartCode = Me.SupplierCode.Trim
                If partTj.Analytic1 Then accAnalytic1Code = Me.AnalyticGroup1.Trim
                If partTj.Analytic2 Then accAnalytic2Code = Me.AnalyticGroup2.Trim
            End If

            ' A stored, posted document uses the netting variant, which also receives this ISN.
            ' Otherwise the plain remainder query is used. The partner id is passed only when the
            ' prepayment account requires a party and the supplier is found in the cache;
            ' otherwise -1 is passed.
            If StoredInDb AndAlso Not IsDraftOrDeleted Then
                If partTj IsNot Nothing AndAlso partTj.Ident AndAlso Not String.IsNullOrWhiteSpace(Me.SupplierCode) Then
                    Dim psCache = Me.BOS.Cache.Partners.GetPartnerByCode(Me.SupplierCode, True)
                    If psCache IsNot Nothing Then
                        BOS.CS.GetRemByPartAndAnalyticsForAccNetting(Me.PrePaymentSyntAcc, psCache.PartID, accAnalytic1Code, accAnalytic2Code, CurrCode, Me.DocDate, Me.ISN, curRowAmountCurr, curRowAmount)
                    Else
                        BOS.CS.GetRemByPartAndAnalyticsForAccNetting(Me.PrePaymentSyntAcc, -1, accAnalytic1Code, accAnalytic2Code, CurrCode, Me.DocDate, Me.ISN, curRowAmountCurr, curRowAmount)
                    End If
                Else
                    BOS.CS.GetRemByPartAndAnalyticsForAccNetting(Me.PrePaymentSyntAcc, -1, accAnalytic1Code, accAnalytic2Code, CurrCode, Me.DocDate, Me.ISN, curRowAmountCurr, curRowAmount)
                End If
            Else
                If partTj IsNot Nothing AndAlso partTj.Ident AndAlso Not String.IsNullOrWhiteSpace(Me.SupplierCode) Then
                    Dim psCache = Me.BOS.Cache.Partners.GetPartnerByCode(Me.SupplierCode, True)
                    If psCache IsNot Nothing Then
                        BOS.CS.GetRemByPartAndAnalytics(Me.PrePaymentSyntAcc, psCache.PartID, accAnalytic1Code, accAnalytic2Code, CurrCode, Me.DocDate, curRowAmountCurr, curRowAmount)
                    Else
                        BOS.CS.GetRemByPartAndAnalytics(Me.PrePaymentSyntAcc, -1, accAnalytic1Code, accAnalytic2Code, CurrCode, Me.DocDate, curRowAmountCurr, curRowAmount)
                    End If
                Else
                    BOS.CS.GetRemByPartAndAnalytics(Me.PrePaymentSyntAcc, -1, accAnalytic1Code, accAnalytic2Code, CurrCode, Me.DocDate, curRowAmountCurr, curRowAmount)
                End If
            End If
            ' Only a positive remainder in curRowAmountCurr is netted, capped at the credited
            ' total. For example, a remainder of 300 against a total of 500 nets 300, while a
            ' remainder of 700 nets 500 using MTAmount for the national amount.
            If curRowAmountCurr > 0 Then
                'Adding new EntanglementsRow
                entries.Add(New EntriesEngine.EntriesRow(Me) With
                {
                    .SyntAccountCodeDb = Me.SupplierSyntAcc,
                    .PartCodeDb = If(partTj IsNot Nothing AndAlso partTj.Ident, Me.SupplierCode.Trim, ""),
                    .CurrCodeDb = Me.CurrCode,
                    .Analytic1CodeDb = SupplierAccAn1,
                    .Analytic2CodeDb = SupplierAccAn2,
                    .SyntAccountCodeCr = Me.PrePaymentSyntAcc,
                    .PartCodeCr = accPartCode,
                    .CurrCodeCr = Me.CurrCode,
                    .Analytic1CodeCr = accAnalytic1Code,
                    .Analytic2CodeCr = accAnalytic2Code,
                    .SummNCC = If(Math.Abs(curRowAmountCurr) < MTAmountCurr, Math.Abs((curRowAmountCurr * Me.CurrExChngRate / Me.CurrExChngBase).RoundAs(2)), MTAmount),
                    .SummCurr = If(Math.Abs(curRowAmountCurr) < MTAmountCurr, Math.Abs(curRowAmountCurr), MTAmountCurr),
                    .Comment = Me.Comment,
                    .Op = "M",
                    .IsSystemGenerated = True
                })

            End If
        End If
        Return entries
    End Function

    ''' <summary>
    ''' The conversion pair used throughout is: national amount = document amount × CurrExChngRate /
    ''' CurrExChngBase. Both default to 1 in the constructor.
    ''' </summary>
    Public Property CurrExChngRate() As Decimal
    Public Property CurrExChngBase() As Decimal
    ''' <summary>
    ''' Storage code passed to MTEngine for parameter checks and for every transaction.
    ''' </summary>
    Public Property Storage() As String = String.Empty
    Public Property SupplierCode() As String = String.Empty 'Մատակարարի կոդը
    Public Property SupplierSyntAcc() As String = String.Empty 'Մատակարարի հաշիվ
    Public Property PrePaymentSyntAcc() As String = String.Empty 'Նախավճարի հաշիվ
    ''' <summary>
    ''' When this is Nothing, the date check in Store does not fire.
    ''' </summary>
    Public Property OverheadExpDate() As Date? 'Բեռնափոխադրավճարի ամսաթիվ
    Public Property VATSyntAcc() As String = String.Empty 'ԱԱՀ-ի հաշիվ
    ''' <summary>
    ''' Held in document currency and converted with the rate pair before it is used in transactions
    ''' and entries.
    ''' </summary>
    Public Property SummVAT() As Decimal 'ԱԱՀ-ի գումարը
    ''' <summary>
    ''' When True, RefreshMTList keeps the user's Include choices. Convert mode sets it when any old
    ''' row was excluded.
    ''' </summary>
    Public Property AllowMTListEdit() As Boolean 'Թույլատրել խմբագրել տեղակայելի արժեքների ցուցակը:Տեղակայելի արժեքների ցուցակը մուտքագրվում է ձեռքով(Բաց թողարկման դեպքում լրացվող դաշտ)
    ''' <summary>
    ''' "1" is the only value that can produce a VAT entry.
    ''' </summary>
    Public Property OverheadExpType() As String = "" 'Կատարողական փաստաթղթի տեսակը
    ''' <summary>
    ''' "1" divides Summ over the rows. "2" derives Summ from the rows' distributed amounts.
    ''' </summary>
    Public Property DistrType() As String = "" 'Տեղակայման տեսակ
    ''' <summary>
    ''' "1" weights by Summa, "2" by Quantity, and any other value by Quantity × Coeff.
    ''' </summary>
    Public Property DistrSumBy() As String = ""  'Տեղակայել ըստ՝

    ''' <summary>
    ''' Moves each row's VAT into the transaction cost amount and adds SummVAT to the credited
    ''' total.
    ''' </summary>
    Public Property IncludeVATInCost() As Boolean 'ԱԱՀ մասը ներառել ինքնարժեքի մեջ

    ''' <summary>
    ''' After the base load, rows are read from MTOVERHEADEXPLIST only if MTList is still empty,
    ''' ordered by RowID. The inner joins leave out rows whose material or unit no longer exists.
    ''' </summary>
    Public Overrides Sub Load(ByVal mISN As System.Guid)
        MyBase.Load(mISN)
        If MTList.Count = 0 Then

            Using sqlCom1 As New SqlClient.SqlCommand

                sqlCom1.Connection = BOS.Connection
                sqlCom1.CommandText =
                    " SELECT " &
                    "  LIST.fMTID ," &
                    " LIST.fQUANTITY," &
                    " LIST.fSUMMA," &
                    " LIST.fDISTRSUMMA ," &
                    " LIST.fACC," &
                    " LIST.fINCLUDE ," &
                    " LIST.fROWID," &
                    " LIST.fROWNUM," &
                    " LIST.fCOEFF ," &
                    " MT.fMTCODE," &
                    " MT.fCAPTION AS fMTNAME," &
                    " MT.fFULLCAPTION ," &
                    " QNTUNIT.fFRACTION AS fUNITFRACTION," &
                    " QNTUNIT.fBRIEF AS fUNITBRIEF " &
                    " FROM MTOVERHEADEXPLIST AS LIST " &
                    "        INNER JOIN MATERIALS AS MT                 ON (LIST.fMTID = MT.fMTID) " &
                    "        INNER JOIN QNTUNIT                 ON (QNTUNIT.fCODE = MT.fUNIT) " &
                    " WHERE fISN = @ISN " &
                    " ORDER BY fROWID "
                sqlCom1.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mISN

                Using sdRead As SqlClient.SqlDataReader = sqlCom1.ExecuteReader

                    Dim fMTID As Int32 = sdRead.GetOrdinal("fMTID")
                    Dim fMTNAME As Int32 = sdRead.GetOrdinal("fMTNAME")
                    Dim fFULLCAPTION As Int32 = sdRead.GetOrdinal("fFULLCAPTION")


                    Dim fUNIT As Int32 = sdRead.GetOrdinal("fUNITBRIEF")
                    Dim fQNT As Int32 = sdRead.GetOrdinal("fQUANTITY")
                    Dim fSUMMA As Int32 = sdRead.GetOrdinal("fSUMMA")
                    Dim fDISTRSUMMA As Int32 = sdRead.GetOrdinal("fDISTRSUMMA")
                    Dim fACC As Int32 = sdRead.GetOrdinal("fACC")
                    Dim fINCLUDE As Int32 = sdRead.GetOrdinal("fINCLUDE")

                    Dim fROWID As Int32 = sdRead.GetOrdinal("fROWID")
                    Dim fROWNUM As Int32 = sdRead.GetOrdinal("fROWNUM")
                    Dim fMTCODE As Int32 = sdRead.GetOrdinal("fMTCODE")
                    Dim fUNITFRACTION As Int32 = sdRead.GetOrdinal("fUNITFRACTION")
                    Dim fCOEFF As Int32 = sdRead.GetOrdinal("fCOEFF")

                    Dim curMT As MTOverheadExpSpecificationRow

                    While sdRead.Read
                        curMT = New MTOverheadExpSpecificationRow(Me)

                        curMT.MTID = sdRead.GetInt32(fMTID)
                        curMT.MTName = sdRead.GetString(fMTNAME)
                        curMT.FullName = sdRead.GetString(fFULLCAPTION)

                        curMT.UnitBrief = sdRead.GetString(fUNIT)
                        curMT.Quantity = sdRead.GetDecimal(fQNT)
                        curMT.Summa = sdRead.GetDecimal(fSUMMA)
                        curMT.DistributedSumma = sdRead.GetDecimal(fDISTRSUMMA)
                        curMT.SyntAcc = sdRead.GetString(fACC)
                        curMT.Include = sdRead.GetBoolean(fINCLUDE)
                        curMT.RowID = sdRead.GetInt32(fROWID)
                        curMT.RowNum = sdRead.GetInt16(fROWNUM)

                        curMT.MTCode = sdRead.GetString(fMTCODE)
                        ' The unit's fraction column is read as the Boolean flag that
                        ' ValidateQuantity uses.
                        curMT.UnitFraction = sdRead.GetBoolean(fUNITFRACTION)
                        curMT.Coeff = sdRead.GetDecimal(fCOEFF)
                        MTList.Add(curMT)
                    End While
                End Using

            End Using

        End If
    End Sub

    ''' <summary>
    ''' Creates an empty document through the full constructor.
    ''' </summary>
    Public Sub New(ByVal BOS As BusinessObjectsServer)

        Me.New(BOS, Guid.Empty)

    End Sub

    ''' <summary>
    ''' Sets defaults, loads when an ISN is given, then computes the state flags. ReloadCaches comes
    ''' last because it reads StoredInDb and IsDraftOrDeleted.
    ''' </summary>
    Public Sub New(ByVal BOS As BusinessObjectsServer, ByVal mISN As System.Guid)

        MyBase.New(BOS, True)
        Me.CurrExChngRate = 1
        Me.CurrExChngBase = 1
        Me.OverheadExpType = "1"
        Me.VATType = "1"
        Me.SummVAT = 0
        ' The integer 1 is converted to the string "1" on assignment, the value that
        ' DistributeSumm and Store test.
        Me.DistrType = 1
        Me.DistrSumBy = 1
        ' The list must exist before Load, which reads MTList.Count.
        Me.MTList = New List(Of MTOverheadExpSpecificationRow)

        If mISN <> Guid.Empty Then
            Load(mISN)
        End If

        ReloadCaches()

    End Sub

    ''' <summary>
    ''' Editable documents get CheckDBCacheRelevance = True, which the row validators pass on.
    ''' Posted documents reload the material and account caches here instead.
    ''' </summary>
    Private Sub ReloadCaches()
        StateNewOrDraftOrDeleted = (((Not StoredInDb) OrElse IsDraftOrDeleted))
        CheckDBCacheRelevance = StateNewOrDraftOrDeleted
        If Not CheckDBCacheRelevance Then
            BOS.Cache.Materials.ReloadIfNecessary()
            BOS.Cache.Accounts.ReloadIfNecessary()
        End If
    End Sub


    ''' <summary>
    ''' The body keys must match the ones read in ParseBody. For example, CurrExChngRate is stored
    ''' under "CurExChng" and CurrExChngBase under "CourseCount".
    ''' </summary>
    Protected Overrides Sub FillBody(ByVal bodyWriter As DocumentBodyWriter)
        CommonFillBody(bodyWriter)

        bodyWriter.WriteDecimal("CurExChng", Me.CurrExChngRate)
        bodyWriter.WriteDecimal("CourseCount", Me.CurrExChngBase)
        bodyWriter.WriteBoolean("IncludeVATInCost", Me.IncludeVATInCost)
        bodyWriter.WriteString("SupplierAcc", Me.SupplierSyntAcc)
        bodyWriter.WriteString("PrePaymentAcc", Me.PrePaymentSyntAcc)
        bodyWriter.WriteString("VATAcc", Me.VATSyntAcc)
        bodyWriter.WriteString("OverheadExpType", Me.OverheadExpType)
        bodyWriter.WriteDecimal("SummVAT", Me.SummVAT)
        bodyWriter.WriteDate("OverheadExpDate", Me.OverheadExpDate)
        bodyWriter.WriteString("Storage", Me.Storage)
        bodyWriter.WriteBoolean("AllowMTListEdit", Me.AllowMTListEdit)
        bodyWriter.WriteString("DistrSumBy", Me.DistrSumBy)
        bodyWriter.WriteString("DistrType", Me.DistrType)
    End Sub

    ''' <summary>
    ''' Reads the keys that FillBody writes. An empty DistrType or DistrSumBy from an older body
    ''' defaults to "1". Convert mode also reads old fields and the old row list. An upgrade from
    ''' database version 603 reads the currency code. Otherwise AllowMTListEdit is read.
    ''' </summary>
    Protected Overrides Sub ParseBody(ByVal bodyReader As DocumentBodyReader)
        CommonParseBody(bodyReader)

        With bodyReader
            Me.CurrExChngRate = .GetDecimal("CurExChng")
            Me.CurrExChngBase = .GetDecimal("CourseCount")
            Me.IncludeVATInCost = .GetBoolean("IncludeVATInCost")
            Me.SupplierSyntAcc = .GetString("SupplierAcc")
            Me.PrePaymentSyntAcc = .GetString("PrePaymentAcc")
            Me.VATSyntAcc = .GetString("VATAcc")
            Me.OverheadExpType = .GetString("OverheadExpType")
            Me.SummVAT = .GetDecimal("SummVAT")
            Me.OverheadExpDate = .GetDate("OverheadExpDate")
            Me.Storage = .GetString("Storage")
            Me.DistrType = .GetString("DistrType")
            Me.DistrSumBy = .GetString("DistrSumBy")
            'changing old default values
            If DistrSumBy = String.Empty Then DistrSumBy = 1
            If DistrType = String.Empty Then DistrType = 1
            If BOS.ConvertMode Then
                Me.VATType = .GetString("VATType")
                ' The ElseIf matters: an old "2" becomes "3" and is not then turned into "4".
                If Me.VATType = "3" Then
                    Me.VATType = "4"
                ElseIf Me.VATType = "2" Then
                    Me.VATType = "3"
                End If

                Me.CurrCode = .GetString("CurCode")
                Me.ExportedType = .GetString("ExportedType")
                Me.InvoiceNumber = .GetString("InvNum")
                Me.InvoiceDate = .GetDate("InvDate")
                Me.SupplierCode = .GetString("SupplierCode")
                ' Must follow the SupplierCode read, so that PartnerID is resolved from it.
                GettingIdentifiersFromCodes() 'for restore PartID from partCode
                ' The old rows are held in MTListOld until Store's convert branch turns them into
                ' current rows.
                Me.MTListOld = .GetList("MTLIST", Function() New MTOverheadExpSpecificationRowOld)
            ElseIf BOS.UpgradeMode AndAlso BOS.CoreParams.DBVersion = 603 Then
                Me.CurrCode = .GetString("CurCode")
            Else
                Me.AllowMTListEdit = .GetBoolean("AllowMTListEdit")
            End If
        End With

    End Sub

    Protected Overrides Sub GettingCodesFromIdentifiers()
        Dim mP As Partner = Nothing
        ' Derives SupplierCode from the stored PartnerID.
        Me.SupplierCode = GetPartnerCodeFromPartnerID(Me.BOS, Me.PartnerID, mP)
    End Sub

    Protected Overrides Sub GettingIdentifiersFromCodes()
        Dim mP As Partner = Nothing
        ' Resolves PartnerID from SupplierCode. PartnerName is refreshed only outside convert
        ' mode, and it is left empty when the partner is not found.
        Me.PartnerID = GetPartnerIDFromPartnerCode(Me.BOS, Me.SupplierCode, mP)
        If Not BOS.ConvertMode Then
            Me.PartnerName = ""
            If mP IsNot Nothing Then
                Me.PartnerName = mP.Caption
            End If
        End If
    End Sub

    ''' <summary>
    ''' One material row of the distribution list. The setters of validated properties reset the
    ''' force-validation bit only when the value actually changes.
    ''' </summary>
    Public Class MTOverheadExpSpecificationRow

        Inherits DocumentGridRow

        ''' <summary>
        ''' Registers the validators once per type for MTCode, Quantity, Coeff and SyntAcc. Each
        ''' lambda casts the generic row back to this type.
        ''' </summary>
        Shared Sub New()
            RegisterPropertyValidators(
                GetType(MTOverheadExpSpecificationRow), True,
                New Dictionary(Of String, Action(Of DocumentGridRow, DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)) From {
                    {"MTCode", Sub(row, info) ValidateCode(CType(row, MTOverheadExpSpecificationRow), info)},
                    {"Quantity", Sub(row, info) ValidateQuantity(CType(row, MTOverheadExpSpecificationRow), info)},
                    {"Coeff", Sub(row, info) ValidateCoeff(CType(row, MTOverheadExpSpecificationRow), info)},
                    {"SyntAcc", Sub(row, info) ValidateSyntAcc(CType(row, MTOverheadExpSpecificationRow), info)}
                }
                )
        End Sub

        <DocumentGridColumn("Code")> Public Property MTCode() As String
            Get
                Return _mtCode
            End Get
            Set(value As String)
                If _mtCode <> value Then
                    ResetForceValidationBit("MTCode")
                    _mtCode = value
                End If
            End Set
        End Property
        ''' <summary>
        ''' Stays -1 until Store or RefreshMTList resolves the material.
        ''' </summary>
        <DocumentGridColumn("MTID")> Public Property MTID() As Integer = -1
        <DocumentGridColumn("RowNum")> Public Property RowNum() As Int16
        <DocumentGridColumn("QTY")> Public Property Quantity() As Decimal
            Get
                Return _quantity
            End Get
            Set(value As Decimal)
                If _quantity <> value Then
                    ResetForceValidationBit("Quantity")
                    _quantity = value
                End If
            End Set
        End Property
        <DocumentGridColumn("Summa")> Public Property Summa() As Decimal
        <DocumentGridColumn("DistributedSumma")> Public Property DistributedSumma() As Decimal
        <DocumentGridColumn("Acc")> Public Property SyntAcc() As String
            Get
                Return _syntAcc
            End Get
            Set(value As String)
                If _syntAcc <> value Then
                    ResetForceValidationBit("SyntAcc")
                    _syntAcc = value
                End If
            End Set
        End Property
        <DocumentGridColumn("Include")> Public Property Include() As Boolean
        <DocumentGridColumn("RowId")> Public Property RowID() As Integer
        ''' <summary>
        ''' Copied from the material's unit. False forbids fractional quantities.
        ''' </summary>
        Public Property UnitFraction() As Boolean = False
        Public Property MTName() As String = "" 'Նյութի անվանումը
        Public Property FullName() As String = "" 'Նյութի լրիվ անվանումը
        Public Property UnitBrief() As String = "" 'Չափման միավորի անվանումը
        Public Property Coeff() As Decimal
            Get
                Return _coeff
            End Get
            Set(value As Decimal)
                If _coeff <> value Then
                    ResetForceValidationBit("Coeff")
                    _coeff = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Stops after a critical empty-code error, so the material lookup never runs on an empty
        ''' code.
        ''' </summary>
        Private Shared Sub ValidateCode(ByVal row As MTOverheadExpSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            PropertyValidators.EmptyStringValidate(row.MTCode, info, Core.Resources.Code)
            If info.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical Then Return
            PropertyValidator.ValidateMaterial(row.PO.BOSBase, row.MTCode, info, row.PO.CheckDBCacheRelevance)
        End Sub

        Private Shared Sub ValidateCoeff(ByVal row As MTOverheadExpSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            PropertyValidators.PositiveValidate(row.Coeff, info, Core.Resources.OverHeadExpCoeff)
        End Sub

        ''' <summary>
        ''' The quantity must be positive. With a non-fractional unit, 2.5 fails because Fix(2.5) =
        ''' 2, while 3 passes. This check overwrites any earlier message.
        ''' </summary>
        Private Shared Sub ValidateQuantity(ByVal row As MTOverheadExpSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            PropertyValidators.PositiveValidate(row.Quantity, info, Core.Resources.Quantity)
            If Not row.UnitFraction AndAlso row.Quantity <> Fix(row.Quantity) Then
                info.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical
                info.ErrorText = String.Format(Resources.MTQntUnitHavntFractionalPart, row.MTCode)
            End If
        End Sub

        ''' <summary>
        ''' An empty account is allowed. A given account must pass the leaf-account check.
        ''' </summary>
        Private Shared Sub ValidateSyntAcc(ByVal row As MTOverheadExpSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            If Not String.IsNullOrWhiteSpace(row.SyntAcc) Then
                PropertyValidator.ValidateLeafAccount(row.PO.BOSBase, row.SyntAcc, info, row.PO.CheckDBCacheRelevance)
            End If
        End Sub

        Public Sub New(po As PersistableObject)
            MyBase.New(po)
        End Sub


        Private _mtCode As String
        Private _quantity As Decimal
        Private _syntAcc As String = String.Empty
        ''' <summary>
        ''' The coefficient defaults to 1, so a row without one counts its plain quantity under
        ''' Quantity × Coeff weighting.
        ''' </summary>
        Private _coeff As Decimal = 1

    End Class

    ''' <summary>
    ''' Row shape of the old body list read in convert mode. Store turns each one into a current
    ''' row, deriving DistributedSumma from NewCost - Cost.
    ''' </summary>
    Public Class MTOverheadExpSpecificationRowOld
        <DocumentGridColumn("Code")> Public Property MTCode() As String = ""
        <DocumentGridColumn("Name")> Public Property MTName() As String = "" 'Նյութի անվանումը
        <DocumentGridColumn("Unit")> Public Property UnitBrief() As String = "" 'Չափման միավորի անվանումը
        <DocumentGridColumn("QTY")> Public Property Quantity() As Decimal
        <DocumentGridColumn("Cost")> Public Property Cost() As Decimal
        <DocumentGridColumn("NewCost")> Public Property NewCost() As Decimal
        <DocumentGridColumn("Summa")> Public Property Summa() As Decimal
        <DocumentGridColumn("Acc")> Public Property SyntAcc() As String = ""
        <DocumentGridColumn("Include")> Public Property Include() As Boolean
        <DocumentGridColumn("RowId")> Public Property RowID() As Int16
    End Class

    ''' <summary>
    ''' Filled only by ParseBody in convert mode, and read only by Store's convert branch.
    ''' </summary>
    Private Property MTListOld() As List(Of MTOverheadExpSpecificationRowOld)
    ''' <summary>
    ''' Shared by Store, RefreshMTList, DistributeSumm, CalcMTListSumm, Load and Clone.
    ''' RefreshMTList replaces it as a whole.
    ''' </summary>
    Public Property MTList() As List(Of MTOverheadExpSpecificationRow)

End Class
