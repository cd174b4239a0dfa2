' Holds one document that reconstructs, revalues or partially liquidates a single fixed asset
' inventory number, keeping the asset's financial, tax and deferred-income figures before (Old)
' and after (New) the change. When posting, Store first brings depreciation and usable life
' forward to the document date from the asset's locked last state and checks that the caller's Old
' figures still match. It then validates the change and posts two operations through FAEngine, an
' accrual (AMT) operation followed by the REC, RVL or PRT operation, each with calculation and
' depreciation rows, and rewrites the asset's rest record. Load rebuilds the Old and New figures
' from those FAEngine lists, or from the single draft row that StoreToDraft writes. InnerDelete
' reverses the posted rows and recomputes the rest from the last calculation documents, and
' GenerateSystemEntries turns the accrual row into an expense-to-depreciation entry.
Imports System
Imports System.Collections.Generic
Imports QuataVik.Core

Public Class FAREC_RVL_PRTInner
    Inherits Document
    ''' <summary>
    ''' Inventory number code as entered; Store refuses a blank code and resolves it to InvNumID,
    ''' while Load fills it back from InvNumID at the end.
    ''' </summary>
    Public Property InvNumCode As String = ""
    Public Property InvNumID As Integer
    ''' <summary>
    ''' Old figures are the asset's values on the document date after accrual since the last
    ''' calculation, New figures are the values after the operation; for Short and Decimal, Nothing
    ''' here is simply zero.
    ''' </summary>
    Public Property OldFinUslLife As Short = Nothing
    Public Property OldFinBalSum As Decimal = Nothing
    Public Property OldFinDepSum As Decimal = Nothing
    Public Property OldFinLiqSum As Decimal = Nothing
    Public Property NewFinUslLife As Short = Nothing
    Public Property NewFinBalSum As Decimal = Nothing
    Public Property NewFinDepSum As Decimal = Nothing
    Public Property NewFinLiqSum As Decimal = Nothing
    Public Property OldTaxUslLife As Short = Nothing
    Public Property OldTaxBalSum As Decimal = Nothing
    Public Property OldTaxDepSum As Decimal = Nothing
    Public Property OldTaxLiqSum As Decimal = Nothing
    Public Property NewTaxUslLife As Short = Nothing
    Public Property NewTaxBalSum As Decimal = Nothing
    Public Property NewTaxDepSum As Decimal = Nothing
    Public Property NewTaxLiqSum As Decimal = Nothing
    ''' <summary>
    ''' Deferred-income figures get no checks in ValidateChangingData; Store zeroes them only in
    ''' convert mode, and Load refills only the depreciation pair from posted rows.
    ''' </summary>
    Public Property OldDefIncUslLife As Short = Nothing
    Public Property OldDefIncBalSum As Decimal = Nothing
    Public Property OldDefIncDepSum As Decimal = Nothing
    Public Property NewDefIncUslLife As Short = Nothing
    Public Property NewDefIncBalSum As Decimal = Nothing
    Public Property NewDefIncDepSum As Decimal = Nothing
    ''' <summary>
    ''' Department and responsible person are not edited here: Store and Load copy them from the
    ''' asset's last state, and they are written to both the out and in sides of every operation
    ''' row.
    ''' </summary>
    Public Property Department As String = ""
    Public Property ResponsePersonCode As String = ""
    ''' <summary>
    ''' Accrual figures between the asset's last calculation and the document date: the depreciation
    ''' sums come from CalcDepreciation, and the usable-life values are zero or negative month
    ''' counts, e.g. -3 when three months have passed.
    ''' </summary>
    Public Property FinAMTDepSum As Decimal = Nothing
    Public Property FinAMTUslLife As Short = Nothing
    Public Property TaxAMTDepSum As Decimal = Nothing
    Public Property TaxAMTUslLife As Short = Nothing
    Public Property DefIncAMTDepSum As Decimal = Nothing
    Public Property DefIncAMTUslLife As Short = Nothing
    ''' <summary>
    ''' Set once this document has written new operation rows, so Store pushes the document's own
    ''' lists back into FAEngine after the base Store completes.
    ''' </summary>
    Private IsReloadFAEngineLists As Boolean = Nothing
    ''' <summary>
    ''' Operation, calculation and depreciation rows of this document, filled from FAEngine on Load
    ''' and rebuilt by Store when posting, with the accrual row ahead of the REC, RVL or PRT row.
    ''' </summary>
    Protected Friend Property FAOperList As New List(Of FAEngine.FAOperationRow)
    Protected Friend Property FACalcList As New List(Of FAEngine.FACalcRow)
    Protected Friend Property FAAMTList As New List(Of FAEngine.FAAMTRow)

    ''' <summary>
    ''' Creates an empty document; the Guid.Empty key makes the full constructor skip Load.
    ''' </summary>
    Protected Friend Sub New(ByVal BOS As BusinessObjectsServer)
        Me.New(BOS, Guid.Empty)
    End Sub
    ''' <summary>
    ''' A non-empty key loads the stored document at once, so the FAEngine lists and the Old and New
    ''' figures are ready after construction.
    ''' </summary>
    Protected Friend Sub New(ByVal BOS As BusinessObjectsServer, ByVal mISN As Guid)
        MyBase.New(BOS, True, "")
        If mISN <> Guid.Empty Then
            Load(mISN)
        End If
    End Sub

    Protected Overrides Sub FillBody(ByVal bodyWriter As DocumentBodyWriter)
        CommonFillBody(bodyWriter)
    End Sub
    Protected Overrides Sub ParseBody(ByVal bodyReader As DocumentBodyReader)
        CommonParseBody(bodyReader)
    End Sub

    ''' <summary>
    ''' Called at the end of Load to turn stored identifiers back into the codes shown to the user;
    ''' GettingIdentifiersFromCodes does the reverse before Store validates.
    ''' </summary>
    Protected Overrides Sub GettingCodesFromIdentifiers()
        InvNumCode = GetInvNumCodeFromInvNumID(BOS, InvNumID, Nothing)
        ResponsePersonCode = GetEmployeeCodeFromEmployeeID(BOS, EmplIDRespIn, Nothing)
    End Sub
    Protected Overrides Sub GettingIdentifiersFromCodes()
        InvNumID = GetInvNumIDFromInvNumCode(BOS, InvNumCode, Nothing)
        EmplIDRespIn = GetEmployeeIDFromEmployeeCode(BOS, ResponsePersonCode, Nothing)
    End Sub


    ''' <summary>
    ''' Rebuilds the Old and New figures after the base Load has filled FAEngine's lists. A draft
    ''' carries only the New figures, so its Old figures are recomputed from the asset's current
    ''' state, while a posted document derives both from its own accrual and operation rows. In
    ''' convert mode only the base Load runs.
    ''' </summary>
    Public Overrides Sub Load(ByVal mISN As Guid)
        MyBase.Load(mISN)
        If BOS.ConvertMode Then
            Exit Sub
        End If

        ' Department defaults to the receiving department of the first operation row; the draft
        ' branch may overwrite it from the asset's last state.
        FAOperList = FAEngine.FAOperList
        If FAOperList.Count <> 0 Then
            Department = FAOperList(0).DepartmentIn
        End If

        ' Drafts hold one calculation row with absolute New figures, written by StoreToDraft, so
        ' an empty list is reported as a missing inventory number.
        If IsDraftOrDeleted Then
            FACalcList = FAEngine.FACalcList

            If FACalcList.Count = 0 Then
                Throw New ASException(Resources.ValidateEmptyNumber, "FAInvNum")
            End If

            InvNumID = FACalcList(0).InvNumID

            ' Old figures are the current rest carried forward to DocDate the same way Store does
            ' it; any exception in this block is caught and not rethrown, so the draft still opens
            ' with whatever values were set before it.
            Try
                Dim mFAInvNumLastState As FAInvNumState = BOS.CS().GetFAInvNumLastState(InvNumID)

                Department = mFAInvNumLastState.Department
                EmplIDRespIn = mFAInvNumLastState.EmplIDResp
                ResponsePersonCode = BOS.Cache.Employees().GetEmployeeByID(mFAInvNumLastState.EmplIDResp, True).EmployeeCode
                OldFinUslLife = mFAInvNumLastState.FinUslLifeRem
                OldFinBalSum = mFAInvNumLastState.FinBalRem
                OldFinDepSum = mFAInvNumLastState.FinFullDepRem
                OldFinLiqSum = mFAInvNumLastState.FinLiqRem
                OldTaxUslLife = mFAInvNumLastState.TaxUslLifeRem
                OldTaxBalSum = mFAInvNumLastState.TaxBalRem
                OldTaxDepSum = mFAInvNumLastState.TaxFullDepRem
                OldTaxLiqSum = mFAInvNumLastState.TaxLiqRem

                If mFAInvNumLastState.AMTLastDate > DocDate Then
                    Throw New ASException(String.Format(Resources.FAOpDateOpLastDate, InvNumCode.Trim(), mFAInvNumLastState.AMTLastDate.FormatDDMMYY()))
                End If

                ' For reconstruction the accrual is not added to depreciation, matching Store,
                ' which skips the depreciation comparison for that type.
                If DocType <> DocumentType.FAREC_ReconstructionDoc Then
                    Dim CalcFinDepSum As Decimal
                    Dim CalcTaxDepSum As Decimal
                    BOS.CS().CalcDepreciation(DocDate, InvNumID, mFAInvNumLastState, CalcFinDepSum, CalcTaxDepSum)

                    'пересчитали аморт на дату перед проведением
                    OldFinDepSum += CalcFinDepSum
                    OldTaxDepSum += CalcTaxDepSum
                End If

                'Посчитали отнимать ли п/из, отнимем ниже
                If mFAInvNumLastState.FinIsDepreciate Then
                    ' DateDiff with "m" counts month boundaries crossed, e.g. last calculation 31
                    ' Jan and DocDate 1 Mar gives 2. The remaining life drops by that count but
                    ' not below zero: remaining 24 and 3 months gives 21, remaining 2 and 3 months
                    ' gives 0.
                    Dim FinDiffMonth As Short = DateDiff("m", mFAInvNumLastState.FinCalcLastDate, DocDate)

                    If FinDiffMonth > 0 Then
                        If mFAInvNumLastState.FinUslLifeRem - FinDiffMonth >= 0 Then 'стало быть большее значение меньше на FinDiffMonth
                            OldFinUslLife -= FinDiffMonth
                        Else 'стало быть большее значение было равно 0. Аморт начнется с 1-го месяца оп-и
                            OldFinUslLife = 0
                        End If
                    End If
                End If

                ' Same month count and zero floor for the tax usable life.
                If mFAInvNumLastState.TaxIsDepreciate Then
                    Dim TaxDiffMonth As Short = DateDiff("m", mFAInvNumLastState.TaxCalcLastDate, DocDate)
                    If TaxDiffMonth > 0 Then
                        If mFAInvNumLastState.TaxUslLifeRem - TaxDiffMonth >= 0 Then 'стало быть большее значение меньше на FinDiffMonth
                            OldTaxUslLife -= TaxDiffMonth
                        Else
                            OldTaxUslLife = 0
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try
            ' Each draft row overwrites the New figures, so with more than one row the last one
            ' wins.
            For Each FACalcRow As FAEngine.FACalcRow In FACalcList
                NewFinBalSum = FACalcRow.FinBalSum
                NewFinUslLife = FACalcRow.FinUslLife
                NewFinDepSum = FACalcRow.FinNewDepSum
                NewFinLiqSum = FACalcRow.FinLiqSum

                NewTaxBalSum = FACalcRow.TaxBalSum
                NewTaxUslLife = FACalcRow.TaxUslLife
                NewTaxDepSum = FACalcRow.TaxNewDepSum
                NewTaxLiqSum = FACalcRow.TaxLiqSum

            Next
        Else
            ' Stays -1 if no accrual row is flagged; then no calculation row matches and every row
            ' is treated as an operation delta.
            Dim mAMTRowOpID As Int64 = -1
            FACalcList = FAEngine.FACalcList

            If FACalcList.Count = 0 Then
                Throw New ASException(Resources.ValidateEmptyNumber, "FAInvNum")
            End If

            InvNumID = FACalcList(0).InvNumID

            ' Balance, liquidation and usable-life rests are read up to the operation of the first
            ' calculation row, which Store adds ahead of the REC, RVL or PRT row.
            Dim mFAInvNumLastState As FAInvNumState = BOS.CS().GetCalcSummsUpToByOpID(InvNumID, New FAInvNumState(), FACalcList(0).OpID, False)

            FAAMTList = FAEngine.FAAMTList

            Dim FinDepSumByCalcDoc As Decimal = Nothing
            Dim TaxDepSumByCalcDoc As Decimal = Nothing
            Dim DefIncDepSumByCalcDoc As Decimal = Nothing

            ' New depreciation totals are the accumulated sums up to the highest operation ID of
            ' this document, covering both its accrual and its own change.
            BOS.CS().GetDepreciationSummsUptoOpID(InvNumID, BOS.CS().GetMaxOpIDByDocGuid(ISN), FinDepSumByCalcDoc, TaxDepSumByCalcDoc, DefIncDepSumByCalcDoc)
            NewFinDepSum = FinDepSumByCalcDoc
            NewTaxDepSum = TaxDepSumByCalcDoc
            NewDefIncDepSum = DefIncDepSumByCalcDoc

            ' The accrual row supplies the AMT sums and its operation ID; the other row holds the
            ' New minus Old delta written by CreateFAAMTList, so subtracting it from the New total
            ' gives Old, e.g. New 1,500 with a delta of 300 yields Old 1,200.
            For Each FAAMTRow As FAEngine.FAAMTRow In FAAMTList
                If FAAMTRow.IsOpAMT Then
                    mAMTRowOpID = FAAMTRow.OpID
                    FinAMTDepSum = FAAMTRow.FinDepSum
                    TaxAMTDepSum = FAAMTRow.TaxDepSum
                    DefIncAMTDepSum = FAAMTRow.DefIncDepSum
                Else
                    OldFinDepSum = NewFinDepSum - FAAMTRow.FinDepSum
                    OldTaxDepSum = NewTaxDepSum - FAAMTRow.TaxDepSum
                    OldDefIncDepSum = NewDefIncDepSum - FAAMTRow.DefIncDepSum
                End If
            Next

            ' Balance and liquidation start with New equal to Old; the operation row's deltas are
            ' added in the next loop.
            OldFinBalSum = mFAInvNumLastState.FinBalRem : NewFinBalSum = OldFinBalSum
            OldFinLiqSum = mFAInvNumLastState.FinLiqRem : NewFinLiqSum = OldFinLiqSum

            OldTaxBalSum = mFAInvNumLastState.TaxBalRem : NewTaxBalSum = OldTaxBalSum
            OldTaxLiqSum = mFAInvNumLastState.TaxLiqRem : NewTaxLiqSum = OldTaxLiqSum

            ' The accrual row has to come first in the list, since it sets the Old usable life
            ' that the operation row adds its delta to. E.g. remaining life 24 and accrual -3 give
            ' Old 21, and an operation delta of +12 then gives New 33.
            For Each FACalcRow In FACalcList
                If mAMTRowOpID = FACalcRow.OpID Then
                    FinAMTUslLife = FACalcRow.FinUslLife
                    OldFinUslLife = mFAInvNumLastState.FinUslLifeRem + FinAMTUslLife : NewFinUslLife = OldFinUslLife

                    TaxAMTUslLife = FACalcRow.TaxUslLife
                    OldTaxUslLife = mFAInvNumLastState.TaxUslLifeRem + TaxAMTUslLife : NewTaxUslLife = OldTaxUslLife
                Else
                    NewFinUslLife = OldFinUslLife + FACalcRow.FinUslLife
                    NewFinBalSum = OldFinBalSum + FACalcRow.FinBalSum
                    NewFinLiqSum = OldFinLiqSum + FACalcRow.FinLiqSum

                    NewTaxUslLife = OldTaxUslLife + FACalcRow.TaxUslLife
                    NewTaxBalSum = OldTaxBalSum + FACalcRow.TaxBalSum
                    NewTaxLiqSum = OldTaxLiqSum + FACalcRow.TaxLiqSum
                End If
            Next
        End If

        ' Restores InvNumCode and ResponsePersonCode from the identifiers set above.
        GettingCodesFromIdentifiers()
    End Sub

    ''' <summary>
    ''' Rejects operations that change nothing or that move figures in a direction the document type
    ''' does not allow; Store calls it only when posting, after the Old figures have been reset from
    ''' the asset's current state.
    ''' </summary>
    Private Sub ValidateChangingData()
        If NewFinUslLife < 0 Then
            Throw New ASException(Resources.FAValidUsablePeriod, "FinUslLife")
        End If
        If NewTaxUslLife < 0 Then
            Throw New ASException(Resources.FAValidUsablePeriod, "TaxUslLife")
        End If

        Dim RaiseExceptionOperationNotWritten As Boolean = True

        Select Case DocType
            ' Reconstruction may change usable life and balance only, may not lower the balance,
            ' and an unchanged life and balance in both books counts as no operation.
            Case DocumentType.FAREC_ReconstructionDoc
                If OldFinUslLife = NewFinUslLife AndAlso
                    OldFinBalSum = NewFinBalSum AndAlso
                    OldTaxUslLife = NewTaxUslLife AndAlso
                    OldTaxBalSum = NewTaxBalSum Then
                    If RaiseExceptionOperationNotWritten Then
                        Throw New ASException(QuataVik.Core.Resources.OperationNotWritten, "FinUslLife")
                    End If
                End If
                If OldFinBalSum > NewFinBalSum Then
                    Throw New ASException(Resources.FAInThisOpSkzbZnMecanal, "FinBalSum")
                End If
                If OldTaxBalSum > NewTaxBalSum Then
                    Throw New ASException(Resources.FAInThisOpSkzbZnMecanal, "TaxBalSum")
                End If
            ' Revaluation and partial liquidation need a positive financial balance, a
            ' non-negative tax balance, and depreciation between zero and the balance in each
            ' book.
            Case DocumentType.FARVL_RevaluationDoc, DocumentType.FAPRT_PartialLiquidationDoc
                If NewFinBalSum <= 0 Then
                    Throw New ASException(Resources.InitialCost, "FinBalSum")
                End If

                If NewTaxBalSum < 0 Then
                    Throw New ASException(Resources.InitialTaxCost, "TaxBalSum")
                End If

                If NewFinDepSum < 0 Then
                    Throw New ASException(Resources.FACalcDeprCantBeNegative, "FinDepSum")
                End If

                If NewTaxDepSum < 0 Then
                    Throw New ASException(Resources.FACalcDeprCantBeNegative, "TaxDepSum")
                End If

                If NewFinDepSum > NewFinBalSum Then
                    Throw New ASException(Resources.FACalcDeprValNotGrInitVal, "FinDepSum")
                End If

                If NewTaxDepSum > NewTaxBalSum Then
                    Throw New ASException(Resources.FACalcDeprValNotGrInitVal, "TaxDepSum")
                End If

                ' All eight financial and tax figures unchanged means there is nothing to post.
                If OldFinUslLife = NewFinUslLife AndAlso
                OldFinBalSum = NewFinBalSum AndAlso
                OldFinDepSum = NewFinDepSum AndAlso
                OldFinLiqSum = NewFinLiqSum AndAlso
                OldTaxUslLife = NewTaxUslLife AndAlso
                OldTaxBalSum = NewTaxBalSum AndAlso
                OldTaxDepSum = NewTaxDepSum AndAlso
                OldTaxLiqSum = NewTaxLiqSum Then
                    If RaiseExceptionOperationNotWritten Then
                        Throw New ASException(QuataVik.Core.Resources.OperationNotWritten, "FinUslLife")
                    End If
                End If
                ' A revaluation that lowers the balance may not raise depreciation at the same
                ' time.
                If DocType = DocumentType.FARVL_RevaluationDoc Then
                    If OldFinBalSum > NewFinBalSum AndAlso
                       OldFinDepSum < NewFinDepSum Then
                        Throw New ASException(Resources.FASkzbZnIznWidthNN, "FinBalSum")
                    End If
                    If OldTaxBalSum > NewTaxBalSum AndAlso
                       OldTaxDepSum < NewTaxDepSum Then
                        Throw New ASException(Resources.FASkzbZnIznWidthNN, "TaxBalSum")
                    End If
                Else
                    ' Partial liquidation may only keep or lower the balance and the depreciation
                    ' in both books.
                    If OldFinBalSum < NewFinBalSum Then
                        Throw New ASException(Resources.FAInThisOpSkzbZnNvazel, "FinBalSum")
                    End If
                    If OldTaxBalSum < NewTaxBalSum Then
                        Throw New ASException(Resources.FAInThisOpSkzbZnNvazel, "TaxBalSum")
                    End If
                    If OldFinDepSum < NewFinDepSum Then
                        Throw New ASException(Resources.FAInThisOpZnIznosaNvazel, "FinDepSum")
                    End If
                    If OldTaxDepSum < NewTaxDepSum Then
                        Throw New ASException(Resources.FAInThisOpZnIznosaNvazel, "TaxDepSum")
                    End If
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Builds one calculation row per operation row passed in. The accrual row carries only
    ''' usable-life changes, and the other row carries New minus Old deltas for usable life, balance
    ''' and liquidation. OpID gets the placeholders 1 and 2, which Store swaps for the real
    ''' operation IDs after AddFAOperationRow.
    ''' </summary>
    Private Function CreateFACalcList(ByVal mFAOperList As List(Of FAEngine.FAOperationRow), ByVal mFAInvNumLastState As FAInvNumState) As List(Of FAEngine.FACalcRow)
        Dim mFACalcList As New List(Of FAEngine.FACalcRow)
        Dim mFACalcRow As FAEngine.FACalcRow
        For Each mFAOperationRow As FAEngine.FAOperationRow In mFAOperList
            mFACalcRow = New FAEngine.FACalcRow
            With mFACalcRow
                .InvNumID = InvNumID
                If mFAOperationRow.Op = "AMT" Then
                    Dim AMTNotLastDocWithoutPostSummsNCC As Boolean
                    Dim DocGuid As Guid
                    Dim mFAInvNumState1 As FAInvNumState
                    Dim AMTNotLastDocWithoutPostSummsNCC1 As Boolean
                    Dim DocGuid1 As Guid

                    ' In convert mode the accrual usable life is taken as stored; otherwise it is
                    ' widened by the gap between the current remaining life and the remaining life
                    ' at the last financial calculation document, e.g. FinAMTUslLife -3, current
                    ' 20 and 24 at that document give -3 + (20 - 24) = -7.
                    If BOS.ConvertMode Then
                        .FinUslLife = FinAMTUslLife
                    Else
                        BOS.CS().GetFAFinLastCalcDocument(InvNumID, AMTNotLastDocWithoutPostSummsNCC, DocGuid, Nothing, True)
                        ' An empty document key means no financial calculation document exists for
                        ' the asset, which is reported as a missing inventory number.
                        If DocGuid = Guid.Empty Then
                            Throw New ASException(String.Format(Resources.FAInvNumNotExist, InvNumCode.Trim()))
                        End If
                        mFAInvNumState1 = BOS.CS().GetCalcSummsUpToByOpID(InvNumID, New FAInvNumState(), BOS.CS().GetMaxOpIDByDocGuid(DocGuid), True)
                        .FinUslLife = FinAMTUslLife + (mFAInvNumLastState.FinUslLifeRem - mFAInvNumState1.FinUslLifeRem)
                    End If
                    ' The changed flag is set only when the accrual row actually alters usable
                    ' life.
                    .FinIsDataChanged = (.FinUslLife <> 0)


                    If BOS.ConvertMode = True Then
                        .TaxUslLife = TaxAMTUslLife
                    Else
                        BOS.CS().GetFATaxLastCalcDocument(InvNumID, AMTNotLastDocWithoutPostSummsNCC1, DocGuid1, Nothing, True)
                        If DocGuid1 = Guid.Empty Then
                            Throw New ASException(String.Format(Resources.FAInvNumNotExist, InvNumCode.Trim()))
                        End If
                        Dim mFAInvNumState2 As FAInvNumState = BOS.CS().GetCalcSummsUpToByOpID(InvNumID, New FAInvNumState(), BOS.CS().GetMaxOpIDByDocGuid(DocGuid1), True)
                        .TaxUslLife = TaxAMTUslLife + (mFAInvNumLastState.TaxUslLifeRem - mFAInvNumState2.TaxUslLifeRem)
                    End If
                    .TaxIsDataChanged = (.TaxUslLife <> 0)
                    ' Deferred-income usable life on the accrual row is set only in convert mode.
                    If BOS.ConvertMode = True Then
                        .DefIncUslLife = 0
                    End If

                    .DefIncIsDataChanged = (.DefIncUslLife <> 0)
                    .OpID = 1
                Else
                    ' Deltas, e.g. New balance 12,000 and Old 10,000 store +2,000; Load later adds
                    ' the delta back to Old to rebuild New.
                    .FinUslLife = CShort(NewFinUslLife - OldFinUslLife)
                    .FinBalSum = NewFinBalSum - OldFinBalSum
                    .FinLiqSum = NewFinLiqSum - OldFinLiqSum

                    .TaxUslLife = CShort(NewTaxUslLife - OldTaxUslLife)
                    .TaxBalSum = NewTaxBalSum - OldTaxBalSum
                    .TaxLiqSum = NewTaxLiqSum - OldTaxLiqSum
                    .OpID = 2
                End If
                ' Depreciation flags are copied from the asset state onto both rows.
                .FinIsDepreciate = mFAInvNumLastState.FinIsDepreciate
                .TaxIsDepreciate = mFAInvNumLastState.TaxIsDepreciate
                mFACalcList.Add(mFACalcRow)
            End With
        Next

        Return mFACalcList
    End Function
    ''' <summary>
    ''' Builds one depreciation row per operation row with the asset's department, responsible
    ''' person and expense accounts. The accrual row holds the sums from CalcDepreciation and is
    ''' flagged IsOpAMT, which Load and GenerateSystemEntries rely on; the other row holds New minus
    ''' Old depreciation.
    ''' </summary>
    Private Function CreateFAAMTList(ByVal mFAOperList As List(Of FAEngine.FAOperationRow), ByVal mFAInvNumLastState As FAInvNumState) As List(Of FAEngine.FAAMTRow)
        Dim mFAAMTList As New List(Of FAEngine.FAAMTRow)
        Dim mFAAMTRow As FAEngine.FAAMTRow
        For Each mFAOperationRow As FAEngine.FAOperationRow In mFAOperList
            mFAAMTRow = New FAEngine.FAAMTRow
            With mFAAMTRow
                .InvNumID = InvNumID
                .Department = Department
                .EmplIDResp = EmplIDRespIn
                .ExpSyntAccount = mFAInvNumLastState.ExpSyntAccount
                .DefIncExpSyntAccount = mFAInvNumLastState.DefIncExpSyntAccount
                If mFAOperationRow.Op = "AMT" Then
                    .FinDepSum = FinAMTDepSum
                    .TaxDepSum = TaxAMTDepSum
                    .DefIncDepSum = DefIncAMTDepSum
                    .IsOpAMT = True
                    .OpID = 1
                Else ' REC-1REC RVL PRT
                    .FinDepSum = NewFinDepSum - OldFinDepSum
                    .TaxDepSum = NewTaxDepSum - OldTaxDepSum
                    .DefIncDepSum = NewDefIncDepSum - OldDefIncDepSum
                    .OpID = 2
                End If
                ' Each row's sums are added to the state's full depreciation rests, e.g. a rest of
                ' 1,000, an accrual of 50 and an operation change of 200 end at 1,250.
                mFAInvNumLastState.FinFullDepRem += .FinDepSum
                mFAInvNumLastState.TaxFullDepRem += .TaxDepSum
                mFAInvNumLastState.DefIncFullDepRem += .DefIncDepSum
                mFAAMTList.Add(mFAAMTRow)
            End With
        Next
        Return mFAAMTList
    End Function

    ''' <summary>
    ''' For a new or draft document being posted, recomputes the Old figures from the locked asset
    ''' state, checks them against what the caller holds, validates, and builds the accrual and
    ''' operation rows. Then entries are regenerated, the order number settled, earlier rows
    ''' removed, and the new rows and asset rest written before the base Store. Storing as a draft
    ''' instead reverses posted rows and saves only the New figures.
    ''' </summary>
    Public Overrides Sub Store(ByVal sr As StoreRequest)
        Dim mFAInvNumLastState As FAInvNumState = Nothing
        Dim IsSameAMTDocDate As Boolean = False

        RemoveIllegalChars()

        If Not BOS.ConvertMode Then
            ' The document date must fall in an open working period.
            BOS.CS().CheckWorkingPeriod(DocDate, True, "Date")

            If String.IsNullOrWhiteSpace(InvNumCode) Then
                Throw New ASException(Resources.ValidateEmptyNumber, "FAInvNum")
            End If

            ' Identifiers are resolved before the lock and state lookup below, which use InvNumID.
            GettingIdentifiersFromCodes()

            ' The recalculation runs only for a new document or for a draft being posted;
            ' re-storing a posted document keeps its figures and rows.
            If Not StoredInDb OrElse (IsDraftOrDeleted AndAlso Not sr.MakeDraft) Then
                ' Accrual figures are reset so that CalcDepreciation and the month counts below
                ' start from zero.
                FinAMTDepSum = 0
                FinAMTUslLife = 0

                TaxAMTDepSum = 0
                TaxAMTUslLife = 0

                ' The exclusive, transaction-scoped lock on the inventory number keeps other
                ' documents from changing the asset's rest between reading it here and writing the
                ' new rest.
                BOS.AppLock("FAInvNum", InvNumID.ToString, String.Format(Resources.FAInvNumResourceLocked, InvNumCode), "Exclusive", "Transaction", 0, "public")

                mFAInvNumLastState = BOS.CS().GetFAInvNumLastState(InvNumID)
                With mFAInvNumLastState
                    If Not sr.MakeDraft Then
                        If .State = "4" Then 'списан
                            Throw New ASException(String.Format(Resources.FAInvNumAlreadyIsOFF, .InvNumCode))
                        End If

                        ' An accrual dated after this document is refused; one on the same date is
                        ' allowed but flagged, and later decides whether the order number must be
                        ' renewed.
                        If .AMTLastDate > DocDate Then
                            'операция %s % не может быть выполнена, т.к. дата последней оп-и по москвид %s.
                            Throw New ASException(String.Format(Resources.FAOpDateOpLastDate, InvNumCode, .AMTLastDate.FormatDDMMYY()), "Date")
                        Else
                            If .AMTLastDate = DocDate Then
                                IsSameAMTDocDate = True
                            End If
                        End If
                    End If
                    Department = mFAInvNumLastState.Department
                    EmplIDRespIn = mFAInvNumLastState.EmplIDResp
                    ResponsePersonCode = BOS.Cache.Employees().GetEmployeeByID(mFAInvNumLastState.EmplIDResp, True).EmployeeCode
                    'пересчитали аморт на дату перед проведением
                    BOS.CS().CalcDepreciation(DocDate, InvNumID, mFAInvNumLastState, FinAMTDepSum, TaxAMTDepSum)

                    'Посчитали отнимать ли п/из, отнимем ниже
                    Dim FinDiffMonth As Short = 0
                    Dim TaxDiffMonth As Short = 0
                    ' Accrual usable life is the negative month count since the last calculation,
                    ' capped at the remaining life: remaining 24 with 3 months gives -3, remaining
                    ' 2 with 3 months gives -2, so remaining plus accrual does not go below zero.
                    If .FinIsDepreciate Then
                        FinDiffMonth = DateDiff("m", .FinCalcLastDate, DocDate)

                        If FinDiffMonth <> 0 Then
                            If .FinUslLifeRem - FinDiffMonth >= 0 Then 'стало быть большее значение меньше на FinDiffMonth
                                FinAMTUslLife = -FinDiffMonth
                            Else 'стало быть большее значение было равно 0. Аморт начнется с 1-го месяца оп-и
                                FinAMTUslLife = -.FinUslLifeRem
                            End If
                        End If

                    End If

                    ' Same negative month count and cap for the tax book.
                    If .TaxIsDepreciate Then
                        TaxDiffMonth = DateDiff("m", .TaxCalcLastDate, DocDate)
                        If TaxDiffMonth <> 0 Then
                            If .TaxUslLifeRem - TaxDiffMonth >= 0 Then 'стало быть большее значение меньше на FinDiffMonth
                                TaxAMTUslLife = -TaxDiffMonth
                            Else
                                TaxAMTUslLife = -.TaxUslLifeRem
                            End If
                        End If
                    End If

                    ' When posting, the Old figures the caller supplied must equal the state
                    ' carried forward to DocDate, so a document whose Old figures no longer match
                    ' the asset is refused with OperationNotWritten. Depreciation is compared
                    ' after RoundAs(1) on both sides, and not at all for reconstruction.
                    If Not sr.MakeDraft Then
                        If OldFinUslLife <> (.FinUslLifeRem + FinAMTUslLife) Then
                            Throw New ASException(QuataVik.Core.Resources.OperationNotWritten, "FinUslLife")
                        End If
                        If OldTaxUslLife <> (.TaxUslLifeRem + TaxAMTUslLife) Then
                            Throw New ASException(QuataVik.Core.Resources.OperationNotWritten, "TaxUslLife")
                        End If
                        If DocType <> DocumentType.FAREC_ReconstructionDoc Then
                            If OldFinDepSum.RoundAs(1) <> (.FinFullDepRem + FinAMTDepSum).RoundAs(1) Then
                                Throw New ASException(QuataVik.Core.Resources.OperationNotWritten, "FinDepSum")
                            End If
                            If OldTaxDepSum.RoundAs(1) <> (.TaxFullDepRem + TaxAMTDepSum).RoundAs(1) Then
                                Throw New ASException(QuataVik.Core.Resources.OperationNotWritten, "TaxDepSum")
                            End If
                        End If
                    End If

                    ' The Old figures are then overwritten with the carried-forward state, so
                    ' ValidateChangingData and the row builders work from current values.
                    OldFinUslLife = .FinUslLifeRem + FinAMTUslLife
                    OldFinBalSum = .FinBalRem
                    OldFinDepSum = .FinFullDepRem + FinAMTDepSum
                    OldFinLiqSum = .FinLiqRem

                    OldTaxUslLife = .TaxUslLifeRem + TaxAMTUslLife
                    OldTaxBalSum = .TaxBalRem
                    OldTaxDepSum = .TaxFullDepRem + TaxAMTDepSum
                    OldTaxLiqSum = .TaxLiqRem

                End With
                If Not sr.MakeDraft Then
                    ValidateChangingData()
                End If
            End If

        End If

        ' Stays empty unless a new or draft document is being posted.
        Dim mFAOperList As New List(Of FAEngine.FAOperationRow)
        If Not sr.MakeDraft Then
            If Not StoredInDb OrElse IsDraftOrDeleted Then

                ' In convert mode the New figures arrive as changes and become absolute by adding
                ' the Old figures read from the state, e.g. Old balance 10,000 plus an incoming
                ' 2,000 gives New 12,000; deferred-income figures are zeroed.
                If BOS.ConvertMode Then
                    mFAInvNumLastState = BOS.CS().GetFAInvNumLastState(InvNumID)
                    With mFAInvNumLastState
                        OldFinUslLife = .FinUslLifeRem + FinAMTUslLife
                        OldFinBalSum = .FinBalRem
                        OldFinDepSum = .FinFullDepRem + FinAMTDepSum
                        OldFinLiqSum = .FinLiqRem

                        OldTaxUslLife = .TaxUslLifeRem + TaxAMTUslLife
                        OldTaxBalSum = .TaxBalRem
                        OldTaxDepSum = .TaxFullDepRem + TaxAMTDepSum
                        OldTaxLiqSum = .TaxLiqRem

                        OldDefIncUslLife = 0
                        OldDefIncBalSum = 0
                        OldDefIncDepSum = 0

                    End With

                    NewFinBalSum = OldFinBalSum + NewFinBalSum
                    NewFinUslLife = CShort(OldFinUslLife + NewFinUslLife)
                    NewFinDepSum = OldFinDepSum + NewFinDepSum
                    NewFinLiqSum = OldFinLiqSum + NewFinLiqSum

                    NewTaxBalSum = OldTaxBalSum + NewTaxBalSum
                    NewTaxUslLife = CShort(OldTaxUslLife + NewTaxUslLife)
                    NewTaxDepSum = OldTaxDepSum + NewTaxDepSum
                    NewTaxLiqSum = OldTaxLiqSum + NewTaxLiqSum


                    NewDefIncBalSum = 0
                    NewDefIncUslLife = 0
                    NewDefIncDepSum = 0
                Else
                    ' Outside convert mode, reconstruction keeps depreciation unchanged, and only
                    ' revaluation may change the liquidation sums.
                    If DocType = DocumentType.FAREC_ReconstructionDoc Then
                        NewFinDepSum = OldFinDepSum
                        NewTaxDepSum = OldTaxDepSum
                    End If

                    If DocType <> DocumentType.FARVL_RevaluationDoc Then
                        NewFinLiqSum = OldFinLiqSum
                        NewTaxLiqSum = OldTaxLiqSum
                    End If
                End If


                ' The accrual operation is added first and the REC, RVL or PRT operation second:
                ' the placeholder OpIDs 1 and 2 and the indexes 0 and 1 read after
                ' AddFAOperationRow depend on this order.
                Dim mFAOperationRow As New FAEngine.FAOperationRow
                With mFAOperationRow
                    .Date = DocDate
                    .Op = "AMT"
                    .DepartmentOut = Department
                    .DepartmentIn = Department
                    .EmplIDRespOut = EmplIDRespIn
                    .EmplIDRespIn = EmplIDRespIn
                End With
                mFAOperList.Add(mFAOperationRow)

                mFAOperationRow = New FAEngine.FAOperationRow
                With mFAOperationRow
                    .Date = DocDate
                    ' Any other document type leaves Op unset.
                    Select Case DocType
                        Case DocumentType.FAREC_ReconstructionDoc
                            .Op = "REC"
                        Case DocumentType.FARVL_RevaluationDoc
                            .Op = "RVL"
                        Case DocumentType.FAPRT_PartialLiquidationDoc
                            .Op = "PRT"
                    End Select
                    .DepartmentOut = Department
                    .DepartmentIn = Department
                    .EmplIDRespOut = EmplIDRespIn
                    .EmplIDRespIn = EmplIDRespIn
                End With
                mFAOperList.Add(mFAOperationRow)

                ' Both builders get the same state; CreateFAAMTList also raises its full
                ' depreciation rests by the accrual and the change.
                FACalcList = CreateFACalcList(mFAOperList, mFAInvNumLastState)
                FAAMTList = CreateFAAMTList(mFAOperList, mFAInvNumLastState)
            End If
        End If

        ' System entries are rebuilt only when requested and allowed; an imported store in the
        ' regenerate-or-delete mode starts a new entry list with nothing added.
        If sr.RegenerateEntries AndAlso ValidateOnRegenerateSystemEntries(sr) Then
            Dim NewEntryList As List(Of QuataVik.Accountant.BusinessObjects.EntriesEngine.EntriesRow) = GenerateSystemEntries()
            SetNewEntryList()
            For Each NewEntries As EntriesEngine.EntriesRow In NewEntryList
                AddNewEntry(NewEntries)
            Next
        ElseIf sr.IsImported AndAlso sr.StoreMode = StoreMode.WithRegenerateSystemEntriesOrDeleteEntries Then
            SetNewEntryList()
        End If

        ' When ProcessStoreMode handles the request itself, nothing below runs.
        If ProcessStoreMode(sr) Then
            Exit Sub
        End If


        ' A new document or a changed date takes a fresh order number; on an unchanged date it is
        ' renewed only when posting on the same date as the asset's last accrual while another
        ' document for the asset has a higher order number, so this one sorts after it.
        If Not StoredInDb OrElse DocDate <> OldDocDate Then
            DocOrderNum = GetDocOrderNum()
        Else
            If Not sr.MakeDraft Then
                If IsSameAMTDocDate Then
                    If ExistsDocWithBiggerOrderNum(BOS, InvNumID, InvNumCode, DocDate, DocOrderNum) Then
                        DocOrderNum = GetDocOrderNum()
                    End If
                End If
            End If
        End If

        ' Earlier rows are cleared first: a draft drops its draft rows, and a posted document
        ' being turned into a draft is reversed without deleting the document itself.
        If StoredInDb Then
            If IsDraftOrDeleted Then
                InnerDeleteDraft(False, False)
            ElseIf sr.MakeDraft Then
                InnerDelete(False, False)
            End If
        End If

        ' Summ is the financial balance change, e.g. 10,000 to 12,000 gives 2,000.
        Summ = NewFinBalSum - OldFinBalSum

        If Not sr.MakeDraft Then
            ' A posted document stored again as posted only has its operation rows updated.
            If StoredInDb AndAlso Not IsDraftOrDeleted Then
                FAEngine.UpdateFAOperationRow(FAOperList)
            Else
                ' Each book's rest is rewritten only if its figures changed. Outside convert mode
                ' the compared fields depend on the type: usable life and balance for
                ' reconstruction, plus depreciation and liquidation for revaluation, plus
                ' depreciation for partial liquidation.
                Dim IsFinRestUpdate As Boolean = True
                Dim IsTaxRestUpdate As Boolean = True
                Dim IsDefIncRestUpdate As Boolean = True
                If Not BOS.ConvertMode Then
                    Select Case DocType
                        Case DocumentType.FAREC_ReconstructionDoc
                            If OldFinUslLife = NewFinUslLife AndAlso
                                    OldFinBalSum = NewFinBalSum Then
                                IsFinRestUpdate = False
                            End If
                            If OldTaxUslLife = NewTaxUslLife AndAlso
                                OldTaxBalSum = NewTaxBalSum Then
                                IsTaxRestUpdate = False
                            End If
                            If OldDefIncUslLife = NewDefIncUslLife AndAlso
                                OldDefIncBalSum = NewDefIncBalSum Then
                                IsDefIncRestUpdate = False
                            End If
                        Case DocumentType.FARVL_RevaluationDoc
                            If OldFinUslLife = NewFinUslLife AndAlso
                                    OldFinBalSum = NewFinBalSum AndAlso
                                    OldFinDepSum = NewFinDepSum AndAlso
                                    OldFinLiqSum = NewFinLiqSum Then
                                IsFinRestUpdate = False
                            End If
                            If OldTaxUslLife = NewTaxUslLife AndAlso
                                OldTaxBalSum = NewTaxBalSum AndAlso
                                OldTaxDepSum = NewTaxDepSum AndAlso
                                    OldTaxLiqSum = NewTaxLiqSum Then
                                IsTaxRestUpdate = False
                            End If
                            If OldDefIncUslLife = NewDefIncUslLife AndAlso
                                OldDefIncBalSum = NewDefIncBalSum AndAlso
                                OldDefIncDepSum = NewDefIncDepSum Then
                                IsDefIncRestUpdate = False
                            End If
                        Case DocumentType.FAPRT_PartialLiquidationDoc
                            If OldFinUslLife = NewFinUslLife AndAlso
                                    OldFinBalSum = NewFinBalSum AndAlso
                                    OldFinDepSum = NewFinDepSum Then
                                IsFinRestUpdate = False
                            End If
                            If OldTaxUslLife = NewTaxUslLife AndAlso
                                OldTaxBalSum = NewTaxBalSum AndAlso
                                OldTaxDepSum = NewTaxDepSum Then
                                IsTaxRestUpdate = False
                            End If
                            If OldDefIncUslLife = NewDefIncUslLife AndAlso
                                OldDefIncBalSum = NewDefIncBalSum AndAlso
                                OldDefIncDepSum = NewDefIncDepSum Then
                                IsDefIncRestUpdate = False
                            End If
                    End Select
                End If


                Dim RECPostingOpID As Int64 = -1
                Dim CalcPostingOpID As Int64 = -1
                ' AddFAOperationRow sets the real OpID on each row; index 0 is the accrual and
                ' index 1 the operation, in the order they were added.
                FAEngine.AddFAOperationRow(mFAOperList)
                CalcPostingOpID = mFAOperList(0).OpID
                RECPostingOpID = mFAOperList(1).OpID

                ' Placeholder IDs 1 and 2 from the builders are swapped for the real IDs, and only
                ' the operation row gets the per-book changed flags; the accrual row keeps the
                ' flags set by CreateFACalcList.
                For Each FACalcRow As FAEngine.FACalcRow In FACalcList
                    If FACalcRow.OpID = 1 Then
                        FACalcRow.OpID = CalcPostingOpID
                    Else
                        FACalcRow.OpID = RECPostingOpID
                        FACalcRow.FinIsDataChanged = IsFinRestUpdate
                        FACalcRow.TaxIsDataChanged = IsTaxRestUpdate
                        FACalcRow.DefIncIsDataChanged = IsDefIncRestUpdate
                    End If
                Next

                FAEngine.AddFACalcRow(FACalcList)

                For Each FAAMTRow In FAAMTList
                    If FAAMTRow.OpID = 1 Then
                        FAAMTRow.OpID = CalcPostingOpID
                    Else
                        FAAMTRow.OpID = RECPostingOpID
                    End If
                Next
                FAEngine.AddFAAMTRow(FAAMTList)


                ' For an unchanged book the rest keeps its last calculation date, remaining usable
                ' life and depreciation rest; for a changed book the calculation date moves to
                ' DocDate, life to the New value and the depreciation rest to the full rest.
                ' Balances and liquidation sums are passed as the New values, and DocDate takes
                ' the place InvnerDelete fills with the last accrual document date.
                With mFAInvNumLastState
                    FAEngine.UpdateFARestNew(InvNumID, .MoveLastDate, .State, .Department, .EmplIDResp, .BalSyntAccount, .DepSyntAccount, .ExpSyntAccount,
                                   .DefIncBalSyntAccount, .DefIncDepSyntAccount, .DefIncExpSyntAccount,
                                   If(IsFinRestUpdate, DocDate, .FinCalcLastDate), NewFinBalSum, .FinIsDepreciate, NewFinLiqSum, If(IsFinRestUpdate, NewFinUslLife, .FinUslLifeRem), If(IsFinRestUpdate, .FinFullDepRem, .FinDepRem),
                                   If(IsTaxRestUpdate, DocDate, .TaxCalcLastDate), NewTaxBalSum, .TaxIsDepreciate, NewTaxLiqSum, If(IsTaxRestUpdate, NewTaxUslLife, .TaxUslLifeRem), If(IsTaxRestUpdate, .TaxFullDepRem, .TaxDepRem),
                                   If(IsDefIncRestUpdate, DocDate, .DefIncCalcLastDate), NewDefIncBalSum, .DefIncIsDepreciate, If(IsDefIncRestUpdate, NewDefIncUslLife, .DefIncUslLifeRem), If(IsDefIncRestUpdate, .DefIncFullDepRem, .DefIncDepRem), DocDate, .FinFullDepRem, .TaxFullDepRem, .DefIncFullDepRem)
                End With

                ' The new operations become this document's list and are pushed to FAEngine after
                ' the base Store.
                FAOperList = mFAOperList
                IsReloadFAEngineLists = True
            End If
        Else
            ' A draft save writes only the New figures.
            StoreToDraft()
        End If

        ' The inventory number ID is recorded in CrPartnerID before the base Store runs.
        CrPartnerID = InvNumID
        MyBase.Store(sr)
        If IsReloadFAEngineLists Then
            FAEngine.FAOperList = FAOperList
            FAEngine.FACalcList = FACalcList
            FAEngine.FAAMTList = FAAMTList
        End If

    End Sub

    ''' <summary>
    ''' A draft has only draft rows to remove; a posted document is reversed against the asset rest
    ''' first.
    ''' </summary>
    Public Overrides Sub Delete(Optional IsFullDelete As Boolean = False)
        If IsDraftOrDeleted Then
            InnerDeleteDraft(IsFullDelete)
        Else
            InnerDelete(IsFullDelete)
        End If
    End Sub

    ''' <summary>
    ''' Reverses this document's effect on the asset's rest. Balance and liquidation rests drop by
    ''' the calculation rows' sums and full depreciation rests by the depreciation rows' sums; then
    ''' usable life, depreciation rest and calculation dates are recomputed from the last financial
    ''' and tax calculation documents and written with UpdateFARestNew. With IsDeleteDocument False
    ''' only the transaction rows go, which is how Store turns a posted document into a draft.
    ''' </summary>
    Private Sub InnerDelete(ByVal IsFullDelete As Boolean, Optional ByVal IsDeleteDocument As Boolean = True)
        ' Locks the inventory number and checks that the document can be removed before anything
        ' is read.
        ValidateDeleteOrMakeDraft()
        Dim mFAInvNumLastState As FAInvNumState = BOS.CS().GetFAInvNumLastState(InvNumID)

        ' Subtracting each row's delta undoes the change, e.g. a balance rest of 12,000 minus a
        ' +2,000 row gives 10,000.
        For Each FACalcRow As FAEngine.FACalcRow In FACalcList
            With mFAInvNumLastState
                .FinBalRem -= FACalcRow.FinBalSum
                .FinLiqRem -= FACalcRow.FinLiqSum
                .TaxBalRem -= FACalcRow.TaxBalSum
                .TaxLiqRem -= FACalcRow.TaxLiqSum
            End With
        Next

        'Доразпределяем амортизацию по накопителям
        For Each FAAMTRow As FAEngine.FAAMTRow In FAAMTList
            mFAInvNumLastState.FinFullDepRem -= FAAMTRow.FinDepSum
            mFAInvNumLastState.TaxFullDepRem -= FAAMTRow.TaxDepSum
        Next

        ' Rows are removed before the last calculation documents are looked up, so the lookups
        ' below find the calculation documents that remain.
        If IsDeleteDocument Then
            MyBase.Delete(IsFullDelete)
        Else
            FAEngine.DeleteTrans(True, -1)
        End If
        Dim finRestLifeDep As Decimal = Nothing
        Dim taxRestLifeDep As Decimal = Nothing
        Dim defIncRestLifeDep As Decimal = Nothing

        With mFAInvNumLastState
            Dim IsFinCalcDocWithoutPostSumsNCC As Boolean
            Dim FinCalcDocGuid As Guid
            Dim finCalcLastDate As DateTime
            BOS.CS().GetFAFinLastCalcDocument(.InvNumID, IsFinCalcDocWithoutPostSumsNCC, FinCalcDocGuid, finCalcLastDate, False)

            Dim IsTaxCalcDocWithoutPostSumsNCC As Boolean
            Dim TaxCalcDocGuid As Guid
            Dim TaxCalcLastDate As DateTime
            BOS.CS().GetFATaxLastCalcDocument(.InvNumID, IsTaxCalcDocWithoutPostSumsNCC, TaxCalcDocGuid, TaxCalcLastDate, False)

            'Начиная с Version 3.5.2.0
            Dim IsFullDeprecated As Boolean = False
            Dim DefIncCalcDocGuid As Guid
            Dim DefIncCalcLastDate As Date = Nothing

            ' Without a remaining financial or tax calculation document the rest cannot be
            ' rebuilt, so the deletion fails as a missing inventory number.
            If FinCalcDocGuid = Guid.Empty OrElse TaxCalcDocGuid = Guid.Empty OrElse (IsFullDeprecated AndAlso DefIncCalcDocGuid = Guid.Empty) Then
                Throw New ASException(String.Format(Resources.FAInvNumNotExist, InvNumCode.Trim()))
            End If

            ' Remaining usable life comes from each book's state summed up to the highest
            ' operation of its last calculation document, and the depreciation rests from sums up
            ' to that same operation; the deferred-income rest keeps its current value.
            Dim FinCalcDocOpID As Int64 = BOS.CS().GetMaxOpIDByDocGuid(FinCalcDocGuid)
            Dim TaxCalcDocOpID As Int64 = BOS.CS().GetMaxOpIDByDocGuid(TaxCalcDocGuid)
            Dim mFAInvNumState1 As FAInvNumState = BOS.CS().GetCalcSummsUpToByOpID(InvNumID, New FAInvNumState(), FinCalcDocOpID, True)
            Dim mFAInvNumState2 As FAInvNumState = BOS.CS().GetCalcSummsUpToByOpID(InvNumID, New FAInvNumState(), TaxCalcDocOpID, True)

            Dim AMTLastDocDate As Date
            ' The date of the last remaining accrual document replaces the rest's last accrual
            ' date.
            BOS.CS().GetFALastAMTDocument(.InvNumID, InvNumCode, Nothing, AMTLastDocDate, Nothing)
            BOS.CS().GetFinDepreciationSummsUptoOpID(.InvNumID, FinCalcDocOpID, finRestLifeDep)
            BOS.CS().GetTaxDepreciationSummsUptoOpID(.InvNumID, TaxCalcDocOpID, taxRestLifeDep)
            defIncRestLifeDep = .DefIncDepRem

            FAEngine.UpdateFARestNew(.InvNumID, .MoveLastDate, .State, .Department, .EmplIDResp, .BalSyntAccount, .DepSyntAccount, .ExpSyntAccount,
                                           .DefIncBalSyntAccount, .DefIncDepSyntAccount, .DefIncExpSyntAccount, finCalcLastDate, .FinBalRem, IsFinCalcDocWithoutPostSumsNCC, .FinLiqRem, mFAInvNumState1.FinUslLifeRem, finRestLifeDep, TaxCalcLastDate, .TaxBalRem, IsTaxCalcDocWithoutPostSumsNCC, .TaxLiqRem, mFAInvNumState2.TaxUslLifeRem, taxRestLifeDep, If(DefIncCalcLastDate = Nothing, .DefIncCalcLastDate, DefIncCalcLastDate), .DefIncBalRem, .DefIncIsDepreciate, .DefIncUslLifeRem, defIncRestLifeDep, AMTLastDocDate, .FinFullDepRem, .TaxFullDepRem, .DefIncFullDepRem)
        End With

        ' A normal delete keeps the document as a draft with its New figures; a full delete, or a
        ' reversal called from Store, does not.
        If IsDeleteDocument AndAlso Not IsFullDelete Then
            StoreToDraft()
        End If

    End Sub

    ''' <summary>
    ''' Takes the same exclusive transaction lock on the inventory number as Store before
    ''' ValidateDeleteDocByInvNumID checks that the document may be removed.
    ''' </summary>
    Private Sub ValidateDeleteOrMakeDraft()
        BOS.AppLock("FAInvNum", InvNumID.ToString, String.Format(Resources.FAInvNumResourceLocked, InvNumCode), "Exclusive", "Transaction", 0, "public")
        BOS.CS().ValidateDeleteDocByInvNumID(InvNumID, InvNumCode, Me)
    End Sub

    ''' <summary>
    ''' Saves the document as a draft: one REC, RVL or PRT operation row, a draft calculation row
    ''' holding the absolute New figures (not deltas) that Load reads back, and a draft depreciation
    ''' row with only the inventory number, both keyed by that operation's ID.
    ''' </summary>
    Private Sub StoreToDraft()
        Dim mFAOperList As New List(Of FAEngine.FAOperationRow)
        Dim mFAOperationRow As New FAEngine.FAOperationRow
        With mFAOperationRow
            .Date = DocDate
            Select Case DocType
                Case DocumentType.FAREC_ReconstructionDoc
                    .Op = "REC"
                Case DocumentType.FARVL_RevaluationDoc
                    .Op = "RVL"
                Case DocumentType.FAPRT_PartialLiquidationDoc
                    .Op = "PRT"
            End Select

            .DepartmentOut = Department
            .DepartmentIn = Department
            .EmplIDRespOut = EmplIDRespIn
            .EmplIDRespIn = EmplIDRespIn

        End With
        mFAOperList.Add(mFAOperationRow)

        FAEngine.AddFAOperationRow(mFAOperList)
        ' AddFAOperationRow has set the OpID that keys the draft rows.
        Dim RestOpID As Int64 = mFAOperList(0).OpID

        Dim mFACalcRow As New FAEngine.FACalcRow
        With mFACalcRow
            .InvNumCode = InvNumCode
            ' InvNumID is resolved again and the inventory number locked; the lock also covers
            ' saving an existing draft as a draft, for which Store takes no lock.
            InvNumID = GetInvNumIDFromInvNumCode(BOS, .InvNumCode, Nothing)
            .InvNumID = InvNumID
            BOS.AppLock("FAInvNum", .InvNumID.ToString, String.Format(Resources.FAInvNumResourceLocked, .InvNumCode), "Exclusive", "Transaction", 0, "public")
            .FinBalSum = NewFinBalSum
            .FinUslLife = NewFinUslLife
            .FinNewDepSum = NewFinDepSum
            .FinLiqSum = NewFinLiqSum

            .TaxBalSum = NewTaxBalSum
            .TaxUslLife = NewTaxUslLife
            .TaxNewDepSum = NewTaxDepSum
            .TaxLiqSum = NewTaxLiqSum
        End With
        FAEngine.AddFADraftREC_RVL_PRT_PUR_PPPRow(RestOpID, mFACalcRow)

        Dim mFADraftAMTList As New List(Of FAAMT_Amortisation.FAAmortSpecificationRow)
        Dim mFADraftAMTRow As New FAAMT_Amortisation.FAAmortSpecificationRow(Me)
        mFADraftAMTRow.InvNumID = InvNumID
        mFADraftAMTList.Add(mFADraftAMTRow)
        FAEngine.AddFADraftAMTRow(RestOpID, mFADraftAMTList)

        FAOperList = mFAOperList
        IsReloadFAEngineLists = True
    End Sub


    ''' <summary>
    ''' Fills the analytic codes for one side of an entry: each document analytic group is used only
    ''' if the account is marked for that analytic, otherwise the code is empty, and an account
    ''' missing from the cache gives two empty codes.
    ''' </summary>
    Protected Sub DefineAnalytic1Analytic2ForAccount(ByVal account As String, ByRef analytic1Code As String, ByRef analytic2Code As String)
        Dim accountRow As Directories.AccountsCacheRow = BOS.Cache.Accounts().GetAccountByCode(account, True)
        If accountRow IsNot Nothing Then
            analytic1Code = If(accountRow.Analytic1 = True, AnalyticGroup1.Trim(), "")
            analytic2Code = If(accountRow.Analytic2 = True, AnalyticGroup2.Trim(), "")
        Else
            analytic1Code = ""
            analytic2Code = ""
        End If
    End Sub

    ''' <summary>
    ''' A draft has no rest effect to undo, so only the document or its transaction rows are
    ''' removed.
    ''' </summary>
    Private Sub InnerDeleteDraft(ByVal IsFullDelete As Boolean, Optional ByVal IsDeleteDocument As Boolean = True)
        If IsDeleteDocument Then
            MyBase.Delete(IsFullDelete)
        Else
            FAEngine.DeleteTrans(True, -1)
        End If
    End Sub


    ''' <summary>
    ''' Makes a new unstored document and copies the editable fields into it.
    ''' </summary>
    Friend Overrides Function Clone() As Document
        Dim NewDoc As New FAREC_RVL_PRTInner(BOS)
        CopyDoc(NewDoc)
        Return NewDoc
    End Function
    ''' <summary>
    ''' Only the date, header, analytics, New figures and comment are copied; Old and accrual
    ''' figures are not, and Store recomputes them from the asset's state when the copy is posted.
    ''' Stored entries are copied only when the CopyDocumentEntries parameter is on and this
    ''' document's entries were edited by hand.
    ''' </summary>
    Protected Sub CopyDoc(ByVal clonedDoc As FAREC_RVL_PRTInner)
        With clonedDoc
            .DocDate = DocDate
            .InvNumCode = InvNumCode
            .Department = Department
            .ResponsePersonCode = ResponsePersonCode
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2

            .NewFinUslLife = NewFinUslLife
            .NewFinBalSum = NewFinBalSum
            .NewFinDepSum = NewFinDepSum
            .NewFinLiqSum = NewFinLiqSum

            .NewTaxUslLife = NewTaxUslLife
            .NewTaxBalSum = NewTaxBalSum
            .NewTaxDepSum = NewTaxDepSum
            .NewTaxLiqSum = NewTaxLiqSum

            .Comment = Comment

            If BOS.Params().CopyDocumentEntries AndAlso EntryState = EntryStates.ManualEdited AndAlso GetStoredEntriesList.Count > 0 Then
                For Each entryRow As QuataVik.Accountant.BusinessObjects.EntriesEngine.EntriesRow In GetStoredEntriesList
                    .AddNewEntry(entryRow.Clone(clonedDoc))
                Next
            End If
        End With
    End Sub

    ''' <summary>
    ''' Produces at most one entry per accrual depreciation row with a non-zero financial sum; the
    ''' operation row and tax sums give no entries. Debit is the row's expense account, credit the
    ''' depreciation account that GetPreviousSyntAccountsByOpID returns for the first operation row,
    ''' both in national currency.
    ''' </summary>
    Public Overrides Function GenerateSystemEntries() As List(Of QuataVik.Accountant.BusinessObjects.EntriesEngine.EntriesRow)
        Dim NewEntryList As New List(Of QuataVik.Accountant.BusinessObjects.EntriesEngine.EntriesRow)

        '1. Проведение ОС в затраты:
        '     Дт 20,23,25,26,44 (классификатор вида расходов)
        '     Кт 02 (накопительный счет)
        Dim FAMoveSpecificationRow As FAMOV_Movement.FAMoveSpecificationRow = Nothing

        ' With no operation rows the credit account stays empty.
        If FAOperList.Count <> 0 Then
            FAMoveSpecificationRow = BOS.CS().GetPreviousSyntAccountsByOpID(InvNumID, FAOperList(0).OpID)
        End If

        For Each FAAMTRow As FAEngine.FAAMTRow In FAAMTList 'Амортизация
            If FAAMTRow.FinDepSum = 0 OrElse Not FAAMTRow.IsOpAMT Then
                Continue For
            End If

            Dim EntriesRow As New QuataVik.Accountant.BusinessObjects.EntriesEngine.EntriesRow(Me)
            With EntriesRow
                .SyntAccountCodeDb = FAAMTRow.ExpSyntAccount
                DefineAnalytic1Analytic2ForAccount(FAAMTRow.ExpSyntAccount, .Analytic1CodeDb, .Analytic2CodeDb)
                .PartCodeDb = ""
                .CurrCodeDb = BOS.NCC()

                ' Without account data the credit account is left empty and its analytics are not
                ' set.
                .SyntAccountCodeCr = If(IsNothing(FAMoveSpecificationRow), "", FAMoveSpecificationRow.DepSyntAccount)
                If IsNothing(FAMoveSpecificationRow) = False Then
                    DefineAnalytic1Analytic2ForAccount(FAMoveSpecificationRow.DepSyntAccount, .Analytic1CodeCr, .Analytic2CodeCr)
                End If
                .PartCodeCr = ""
                .CurrCodeCr = BOS.NCC()

                ' SummCurr equals SummNCC because both sides use the national currency.
                .SummNCC = FAAMTRow.FinDepSum
                .SummCurr = .SummNCC
                .Comment = Comment
                .IsSystemGenerated = True
            End With
            NewEntryList.Add(EntriesRow)
        Next

        Return NewEntryList
    End Function

End Class
