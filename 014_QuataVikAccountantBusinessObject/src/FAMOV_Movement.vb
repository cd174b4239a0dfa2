' Holds and stores a fixed-asset movement document whose grid rows list inventory numbers, and the
' same class serves several fixed-asset document types, write-off among them, through DocType
' switches. Store is the main path: it validates the header and rows, then builds the operation
' rows. It then locks each inventory and checks its last recorded state, computes usable-life and
' depreciation changes into FACalcList and FAAMTList, and lets InnerSave write everything through
' FAEngine and rewrite each inventory's rest. The calc and amortisation rows carry placeholder
' OpID values 1 and 2, which InnerSave swaps for the real operation IDs, so those lists must be
' built first. Delete and DeleteOneRecord undo the stored changes and rebuild each inventory's
' rest from its remaining history, and GenerateSystemEntries turns the saved lists into accounting
' entries.
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Exchange
Imports QuataVik.Core.Exchange
Imports QuataVik.Accountant.BusinessObjects.EntriesEngine
Imports QuataVik.Accountant.BusinessObjects.FAEngine

Public Class FAMOV_Movement
    Inherits Document

    ''' <summary>
    ''' Department the assets leave; Load takes it from the first operation row, and in convert mode
    ''' the state check overwrites it with each inventory's recorded department.
    ''' </summary>
    Private _DepartmentOut As String = ""
    Public Property DepartmentOut As String
        Get
            Return _DepartmentOut
        End Get
        Set(ByVal value As String)
            _DepartmentOut = value
        End Set
    End Property

    ''' <summary>
    ''' Receiving department; Load reads it from the second operation row for a posted write-off and
    ''' from the first otherwise, and a write-off does not require it on save.
    ''' </summary>
    Private _DepartmentIn As String = ""
    Public Property DepartmentIn As String
        Get
            Return _DepartmentIn
        End Get
        Set(ByVal value As String)
            _DepartmentIn = value
        End Set
    End Property

    ''' <summary>
    ''' Employee code paired with the inherited EmplIDRespOut; GettingIdentifiersFromCodes and
    ''' GettingCodesFromIdentifiers keep the code and the ID in step.
    ''' </summary>
    Private _ResponsePersonOutCode As String = ""
    Public Property ResponsePersonOutCode As String
        Get
            Return _ResponsePersonOutCode
        End Get
        Set(ByVal value As String)
            _ResponsePersonOutCode = value
        End Set
    End Property

    Private _ResponsePersonInCode As String = ""
    Public Property ResponsePersonInCode As String
        Get
            Return _ResponsePersonInCode
        End Get
        Set(ByVal value As String)
            _ResponsePersonInCode = value
        End Set
    End Property

    ''' <summary>
    ''' Grid rows, one per inventory number; ValidateRepeatedRows rejects two rows with the same
    ''' trimmed code, and an empty list blocks a posted save.
    ''' </summary>
    Private _FAMoveList As List(Of FAMoveSpecificationRow)
    Public Property FAMoveList As List(Of FAMoveSpecificationRow)
        Get
            Return _FAMoveList
        End Get
        Set(ByVal value As List(Of FAMoveSpecificationRow))
            _FAMoveList = value
        End Set
    End Property

    ''' <summary>
    ''' Operation header rows read from FAEngine on Load; a save replaces them with the rows it just
    ''' added, and FAOperList(0).OpID keys every history lookup during entry generation.
    ''' </summary>
    Protected Friend Property FAOperList() As List(Of FAOperationRow)
    ''' <summary>
    ''' Per-inventory usable-life, balance and depreciate-flag changes; ProcessFACalcList rebuilds
    ''' it before InnerSave stores it, and InnerDelete subtracts its values to undo them.
    ''' </summary>
    Protected Friend Property FACalcList() As List(Of FACalcRow)
    ''' <summary>
    ''' Per-inventory depreciation sums; CalcFAAMTListSumm totals their FinDepSum into Summ and
    ''' GenerateDepreciationEntries posts each row.
    ''' </summary>
    Protected Friend Property FAAMTList() As List(Of FAAMTRow)

    ''' <summary>
    ''' Set after a database write so Store copies the four lists back into FAEngine; nothing in
    ''' this class sets it back to False.
    ''' </summary>
    Private IsReloadFAEngineLists As Boolean = False

    ''' <summary>
    ''' Creates an unsaved document by delegating with Guid.Empty, which skips Load.
    ''' </summary>
    Public Sub New(ByVal BOS As BusinessObjectsServer)
        Me.New(BOS, Guid.Empty)
    End Sub

    Public Sub New(ByVal BOS As BusinessObjectsServer, ByVal mISN As Guid)
        MyBase.New(BOS, True)

        ' The lists are created before Load so each is non-null even when Load leaves the FAEngine
        ' copies out in convert mode.
        FAOperList = New List(Of FAOperationRow)

        FAMoveList = New List(Of FAMoveSpecificationRow)
        FACalcList = New List(Of FACalcRow)
        FAAMTList = New List(Of FAAMTRow)
        If mISN <> Guid.Empty Then
            Load(mISN)
        End If
        With Me
            ' A new, draft or deleted document has its row account codes checked against the
            ' database cache; a stored posted document instead reloads the accounts cache here
            ' once.
            .StateNewOrDraftOrDeleted = Not .StoredInDb OrElse .IsDraftOrDeleted
            .CheckDBCacheRelevance = .StateNewOrDraftOrDeleted
            If Not .CheckDBCacheRelevance Then
                BOS.Cache.Accounts.ReloadIfNecessary()
            End If
        End With
    End Sub

    Protected Overrides Sub FillBody(ByVal bodyWriter As DocumentBodyWriter)
        CommonFillBody(bodyWriter)
    End Sub

    ''' <summary>
    ''' Body serialisation is shared through CommonFillBody and CommonParseBody; in convert mode the
    ''' parsed employee codes are turned into IDs at once, because Store resolves them only outside
    ''' convert mode.
    ''' </summary>
    Protected Overrides Sub ParseBody(ByVal bodyReader As DocumentBodyReader)
        CommonParseBody(bodyReader)
        If Me.BOS.ConvertMode Then
            GettingIdentifiersFromCodes()
        End If
    End Sub

    ''' <summary>
    ''' Sums FinDepSum over all amortisation rows, including the negative write-off rows; for a
    ''' write-off with 40 of current and 600 of accumulated depreciation the rows hold 40 and -640,
    ''' so Summ becomes -600.
    ''' </summary>
    Private Function CalcFAAMTListSumm() As Decimal
        CalcFAAMTListSumm = 0
        For Each fAAMTRow As FAAMTRow In FAAMTList
            CalcFAAMTListSumm += fAAMTRow.FinDepSum
        Next
    End Function

    ''' <summary>
    ''' Fills the code properties from the inherited employee IDs; GettingIdentifiersFromCodes does
    ''' the reverse and is the direction Store uses before saving.
    ''' </summary>
    Protected Overrides Sub GettingCodesFromIdentifiers()
        ResponsePersonOutCode = GetEmployeeCodeFromEmployeeID(BOS, EmplIDRespOut)
        ResponsePersonInCode = GetEmployeeCodeFromEmployeeID(BOS, EmplIDRespIn)
    End Sub

    Protected Overrides Sub GettingIdentifiersFromCodes()
        EmplIDRespOut = GetEmployeeIDFromEmployeeCode(BOS, ResponsePersonOutCode)
        EmplIDRespIn = GetEmployeeIDFromEmployeeCode(BOS, ResponsePersonInCode)
    End Sub

    ''' <summary>
    ''' In convert mode only the base load runs and the lists keep whatever they held before.
    ''' </summary>
    Public Overrides Sub Load(ByVal mISN As Guid)
        MyBase.Load(mISN)
        If Not BOS.ConvertMode Then
            FAOperList = FAEngine.FAOperList


            ' A posted write-off has two operation rows and its receiving department is read from
            ' the second; a draft stores a single row with a blank receiving side, so a draft
            ' write-off leaves DepartmentIn unchanged.
            If FAOperList.Count <> 0 Then
                DepartmentOut = FAOperList(0).DepartmentOut
                If Not IsDraftOrDeleted Then
                    DepartmentIn = FAOperList(If(DocType = DocumentType.FAOFF_WriteOffDoc, 1, 0)).DepartmentIn
                ElseIf DocType <> DocumentType.FAOFF_WriteOffDoc Then
                    DepartmentIn = FAOperList(0).DepartmentIn
                End If
            End If
            FAMoveList = FAEngine.FAMoveList
            FACalcList = FAEngine.FACalcList

            ' Copies the depreciate flags saved in the calc rows back onto the grid rows, matched
            ' by InvNumID; write-off, amortisation and draft documents keep the flags as loaded.
            If Not CShort(DocType).Inlist({CShort(DocumentType.FAOFF_WriteOffDoc), CShort(DocumentType.FAAMT_AmortisationDoc)}) AndAlso Not Me.IsDraftOrDeleted Then

                Dim syntDic As New Dictionary(Of Integer, FAMoveSpecificationRow)
                For Each faMove As FAMoveSpecificationRow In Me.FAMoveList
                    ' Dictionary.Add throws if two grid rows share an InvNumID.
                    syntDic.Add(faMove.InvNumID, faMove)
                Next

                Dim moveRow As FAMoveSpecificationRow
                For Each faCalcRow As FACalcRow In Me.FACalcList
                    moveRow = New FAMoveSpecificationRow(Me)
                    ' TryGetValue replaces moveRow with the row stored in the dictionary, so the
                    ' flags land on FAMoveList itself; calc rows without a matching grid row are
                    ' ignored.
                    If syntDic.TryGetValue(faCalcRow.InvNumID, moveRow) Then
                        moveRow.FinIsDepreciate = faCalcRow.FinIsDepreciate
                        moveRow.DefIncIsDepreciate = faCalcRow.DefIncIsDepreciate
                        moveRow.TaxIsDepreciate = faCalcRow.TaxIsDepreciate
                    End If
                Next
            End If


            FAAMTList = FAEngine.FAAMTList
        End If
    End Sub

    ''' <summary>
    ''' Every check is skipped in convert mode; otherwise the document date must fall inside an open
    ''' working period.
    ''' </summary>
    Private Sub ValidateDocFields(ByVal sr As StoreRequest)
        Dim isOFFDoc As Boolean = (DocType = DocumentType.FAOFF_WriteOffDoc)
        With Me
            If Not BOS.ConvertMode Then

                'for the One Entry system the boolean value changed from False to True
                BOS.CS.CheckWorkingPeriod(.DocDate, True, "Date")

                ' Required-field checks apply only to a posted save; a draft may be stored with
                ' blanks.
                If Not sr.MakeDraft Then
                    If String.IsNullOrWhiteSpace(.DepartmentOut) Then
                        Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, Resources.Resources.FADepartmentOut), "FADepartmentOut")
                    End If
                    If String.IsNullOrWhiteSpace(.ResponsePersonOutCode) Then
                        Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, Resources.Resources.FAEmployeeOut), "ResponsePersonOutCode")
                    End If
                    ' A write-off has no receiving side, so only the outgoing department and
                    ' employee are required.
                    If Not isOFFDoc Then
                        If String.IsNullOrWhiteSpace(.DepartmentIn) Then
                            Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, Resources.Resources.FADepartmentIn), "FADepartmentIn")
                        End If
                        If String.IsNullOrWhiteSpace(.ResponsePersonInCode) Then
                            Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, Resources.Resources.FAEmployeeIn), "ResponsePersonInCode")
                        End If
                    End If
                    If FAMoveList.Count = 0 Then
                        Throw New ASException(String.Format(Core.Resources.NamedListIsEpmty, Resources.Resources.FAInvNumsUnion), "FAMoveList")
                    End If

                End If

                ' Row validation and the duplicate check run only while the document is new, draft
                ' or deleted, the same case in which Store rebuilds the lists; the accounts cache
                ' is reloaded first so the leaf-account checks see current accounts.
                If .StateNewOrDraftOrDeleted Then
                    BOS.Cache.Accounts.ReloadIfNecessary()
                    DocumentGridRow.ValidateList(.FAMoveList, Nothing, False)
                    ValidateRepeatedRows()
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Builds the operation rows that InnerSave adds through FAEngine; the first row is always the
    ''' one whose OpID becomes movID.
    ''' </summary>
    Private Sub CreateFAOperList(ByVal faOperationsList As List(Of FAOperationRow), ByVal isOFFDoc As Boolean)
        Dim fAOperationRow As New FAOperationRow
        With fAOperationRow
            .Date = DocDate
            Select Case DocType
                Case DocumentType.FAMOV_MovementDoc
                    .Op = "MOV"
                Case DocumentType.FAPIO_PuttingIntoOperationDoc
                    .Op = "PIO"
                Case DocumentType.FARIO_ReturnInOperationDoc
                    .Op = "RIO"
                Case DocumentType.FATMP_TemporaryDemountingDoc
                    .Op = "TMP"
                Case DocumentType.FAOFF_WriteOffDoc
                    .Op = "AMT"
                Case DocumentType.FAAMT_AmortisationDoc
            End Select
            .DepartmentOut = DepartmentOut
            ' For a write-off the first row leaves the assets in place, with the outgoing
            ' department and employee on both sides.
            .DepartmentIn = If(isOFFDoc, DepartmentOut, DepartmentIn)
            .EmplIDRespOut = EmplIDRespOut
            .EmplIDRespIn = If(isOFFDoc, EmplIDRespOut, EmplIDRespIn)
            faOperationsList.Add(fAOperationRow)
        End With
        ' A write-off gets a second OFF row whose OpID becomes writeOffID in InnerSave; the OpID 2
        ' rows of the calc and amortisation lists are tied to it.
        If isOFFDoc Then
            fAOperationRow = New FAOperationRow
            With fAOperationRow
                .Date = DocDate
                .Op = "OFF"
                .DepartmentOut = DepartmentOut
                .EmplIDRespOut = EmplIDRespOut
                faOperationsList.Add(fAOperationRow)
            End With
        End If
    End Sub
    ''' <summary>
    ''' For each grid row this resolves and locks the inventory, loads its last state, checks it
    ''' against the document type, date, department and employee, and fills FinDepSum and TaxDepSum.
    ''' Store passes checkMoveDocState as isMoveDocAndChangeDepResp, so it starts True for every
    ''' non-movement type and in convert mode. isDocDateEqualAMTLastDate becomes True when any row's
    ''' last amortisation date equals the document date.
    ''' </summary>
    Private Sub FAStateAndSyntheticAccountsValidationInMoveList(ByVal sr As StoreRequest, ByVal isMoveDocAndChangeDepResp As Boolean, ByRef isDocDateEqualAMTLastDate As Boolean)
        Dim finDepSumm As Decimal = 0
        Dim taxDepSumm As Decimal = 0
        Dim state As String = ""
        ' Prior state each type requires: put into operation "1", return to operation "3",
        ' temporary demounting "2"; any other type leaves state empty and skips that check.
        Select Case DocType
            Case DocumentType.FAPIO_PuttingIntoOperationDoc
                state = "1"
            Case DocumentType.FARIO_ReturnInOperationDoc
                state = "3"
            Case DocumentType.FATMP_TemporaryDemountingDoc
                state = "2"
        End Select
        ' For a movement document outside convert mode the flag turns True only when the trimmed
        ' departments or the employee IDs differ; it decides below whether unchanged accounts are
        ' an error.
        If Not isMoveDocAndChangeDepResp Then
            isMoveDocAndChangeDepResp = DepartmentOut.Trim <> DepartmentIn.Trim OrElse Not EmplIDRespOut = EmplIDRespIn
        End If
        For Each faMove As FAMoveSpecificationRow In FAMoveList
            If Not BOS.ConvertMode Then
                ' The inventory is resolved from its code and locked exclusively for the
                ' transaction before its state is read.
                faMove.InvNumID = GetInvNumIDFromInvNumCode(BOS, faMove.InvNumCode)
                BOS.AppLock("FAInvNum", faMove.InvNumID.ToString, String.Format(Resources.Resources.FAInvNumResourceLocked, faMove.InvNumCode), "Exclusive", "Transaction", 0, "public")
            End If
            'if fainvnum has movement, movement need return to current day
            faMove.FAInvNumLastState = BOS.CS.GetFAInvNumLastState(faMove.InvNumID)
            ' A last state of "4" is rejected for every document type, ahead of the type-specific
            ' state test.
            If faMove.FAInvNumLastState.State = "4" Then
                Throw New ASException(String.Format(Resources.Resources.FAInvNumAlreadyIsOFF, faMove.FAInvNumLastState.InvNumCode))
            End If
            ' Each mismatch reports the state the inventory actually has; a state outside "1" to
            ' "4" gets the generic message.
            If Not String.IsNullOrWhiteSpace(state) AndAlso state <> faMove.FAInvNumLastState.State Then
                Select Case faMove.FAInvNumLastState.State
                    Case "1" : Throw New ASException(String.Format(Resources.Resources.FAIsPur, faMove.FAInvNumLastState.InvNumCode))
                    Case "2" : Throw New ASException(String.Format(Resources.Resources.FAIsPIO, faMove.FAInvNumLastState.InvNumCode))
                    Case "3" : Throw New ASException(String.Format(Resources.Resources.FAIsTmp, faMove.FAInvNumLastState.InvNumCode))
                    Case "4" : Throw New ASException(String.Format(Resources.Resources.FAIsOFF, faMove.FAInvNumLastState.InvNumCode))
                    Case Else : Throw New ASException(String.Format(Resources.Resources.FAInvNonCorrectState, faMove.FAInvNumLastState.InvNumCode))
                End Select
            End If
            ' The document may not predate the last amortisation; a date equal to it is allowed
            ' but makes Store reconsider the order number.
            If faMove.FAInvNumLastState.AMTLastDate > DocDate Then
                Throw New ASException(String.Format(Resources.Resources.FAOpDateOpLastDate, faMove.InvNumCode, faMove.FAInvNumLastState.AMTLastDate.FormatDDMMYY), "Date")
            End If
            If faMove.FAInvNumLastState.AMTLastDate = DocDate Then
                isDocDateEqualAMTLastDate = True
            End If

            ' Outside convert mode a mismatch throws; in convert mode it is appended to the log
            ' comment and the header takes the recorded department, so rows after this one are
            ' compared with that new value.
            If faMove.FAInvNumLastState.Department.Trim <> DepartmentOut.Trim Then
                Dim errMessage As String = String.Format(Resources.Resources.FAOpDepartMatch & ", " & DepartmentOut & ", " & faMove.FAInvNumLastState.Department)
                If Not BOS.ConvertMode Then
                    Throw New ASException(errMessage, "FADepartmentOut")
                Else
                    sr.DocLogComment &= " " & errMessage
                End If
                DepartmentOut = faMove.FAInvNumLastState.Department
            End If

            ' The responsible employee follows the same rule: convert mode logs both codes and
            ' adopts the recorded EmplIDResp for the header.
            If Not faMove.FAInvNumLastState.EmplIDResp = EmplIDRespOut Then
                Dim errMessage As String = String.Format(Resources.Resources.FAOpEmloyeeMatch & ", " & ResponsePersonOutCode & ", " & GetEmployeeCodeFromEmployeeID(BOS, faMove.FAInvNumLastState.EmplIDResp))
                If Not BOS.ConvertMode Then
                    Throw New ASException(errMessage, "ResponsePersonOutCode")
                Else
                    sr.DocLogComment &= " " & String.Format(Resources.Resources.FAOpEmloyeeMatch & ", " & GetEmployeeCodeFromEmployeeID(BOS, EmplIDRespOut) & ", " & GetEmployeeCodeFromEmployeeID(BOS, faMove.FAInvNumLastState.EmplIDResp))
                End If
                EmplIDRespOut = faMove.FAInvNumLastState.EmplIDResp
            End If

            If Not Me.BOS.ConvertMode Then
                ' Depreciation up to DocDate is computed per inventory; once the financial sum is
                ' positive the row must name both an expense and a depreciation account, which the
                ' amortisation rows and entries built later use.
                BOS.CS.CalcDepreciation(DocDate, faMove.InvNumID, faMove.FAInvNumLastState, finDepSumm, taxDepSumm)

                If finDepSumm > 0 Then
                    If String.IsNullOrWhiteSpace(faMove.ExpSyntAccount) Then
                        Throw New ASException(String.Format(Resources.Resources.FAExpSyntAccIsEmpty, faMove.InvNumCode.Trim), "FAMoveList")
                    End If

                    If String.IsNullOrWhiteSpace(faMove.DepSyntAccount) Then
                        Throw New ASException(String.Format(Resources.Resources.FADepSyntAccIsEmpty, faMove.InvNumCode.Trim), "FAMoveList")
                    End If
                End If
                faMove.FinDepSum = finDepSumm
                faMove.TaxDepSum = taxDepSumm
            End If

            'DIFFERENTED
            Dim isDifferentModel As Boolean = True

            'legal analitycs
            If Not isMoveDocAndChangeDepResp AndAlso faMove.BalSyntAccount.Trim = faMove.FAInvNumLastState.BalSyntAccount.Trim AndAlso
                faMove.DepSyntAccount.Trim = faMove.FAInvNumLastState.DepSyntAccount.Trim AndAlso
                faMove.ExpSyntAccount.Trim = faMove.FAInvNumLastState.ExpSyntAccount.Trim Then
                ' The row changes nothing when neither department nor employee differ and all
                ' three trimmed accounts equal the recorded ones, so it is rejected. The error
                ' points at the receiving department if the departments match, else at the
                ' receiving employee; e.g. Out and In both "D1", same employee and accounts,
                ' targets FADepartmentIn.
                If isDifferentModel Then
                    Throw New ASException(
                String.Format(Resources.Resources.FAOpDepEquels,
                    faMove.FAInvNumLastState.InvNumCode),
                    If(DepartmentOut.Trim = DepartmentIn.Trim, "FADepartmentIn", "ResponsePersonInCode"))
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds FACalcList from the grid rows and the last states the state check filled. A
    ''' movement document outside convert mode leaves here and keeps the list it had; otherwise each
    ''' row yields an OpID 1 row for the operation and, for a write-off, an OpID 2 row that clears
    ''' the remainders.
    ''' </summary>
    Private Sub ProcessFACalcList(ByVal isMovementDoc As Boolean, ByVal isOFFDoc As Boolean)
        If isMovementDoc AndAlso Not BOS.ConvertMode Then
            Exit Sub
        End If
        Dim fACalcList As New List(Of FACalcRow)
        Dim dateDifInMonth As Short
        Dim liqFinDateDifInMonth As Short
        Dim fACalcRow As FACalcRow
        Dim newRowWithSuchInvNumAdded, newRowWithSuchInvNumAdded2 As Boolean
        For Each faMoveRow As FAMoveSpecificationRow In FAMoveList
            newRowWithSuchInvNumAdded = True
            newRowWithSuchInvNumAdded2 = True
            fACalcRow = New FACalcRow
            With fACalcRow
                .InvNumID = faMoveRow.InvNumID

                'Document depreciate
                dateDifInMonth = 0
                liqFinDateDifInMonth = 0

                ' Elapsed months are charged to usable life only when the inventory was
                ' depreciating and either convert mode applies or this document turns financial
                ' depreciation off.
                If faMoveRow.FAInvNumLastState.FinIsDepreciate Then
                    If BOS.ConvertMode OrElse Not faMoveRow.FinIsDepreciate Then
                        ' DateDiff with "m" counts month boundaries crossed, and the Short is
                        ' tested as a Boolean, so any non-zero count enters. Example: last calc 31
                        ' Jan and DocDate 1 Mar give 2; with FinUslLifeRem 5 the row gets
                        ' FinUslLife -2 and the remainder drops to 3, with FinUslLifeRem 1 it gets
                        ' -1 and stops at 0.
                        dateDifInMonth = DateDiff("m", faMoveRow.FAInvNumLastState.FinCalcLastDate, DocDate) 'FIN
                        If dateDifInMonth Then
                            ' In convert mode an inventory with no depreciation sum whose
                            ' full-depreciation remainder has reached its balance remainder gets
                            ' no usable-life change and marks this side as not needing a row for a
                            ' movement document.
                            If BOS.ConvertMode AndAlso faMoveRow.FinDepSum = 0 AndAlso faMoveRow.FAInvNumLastState.FinFullDepRem >= faMoveRow.FAInvNumLastState.FinBalRem Then 'From convert model movement AndAlso completed dep/z
                                newRowWithSuchInvNumAdded = False
                            Else
                                If faMoveRow.FAInvNumLastState.FinUslLifeRem - dateDifInMonth >= 0 Then
                                    .FinUslLife = -dateDifInMonth
                                Else
                                    .FinUslLife = -faMoveRow.FAInvNumLastState.FinUslLifeRem
                                End If
                                faMoveRow.FAInvNumLastState.FinUslLifeRem += .FinUslLife
                            End If
                        End If
                    End If
                End If

                ' The tax side repeats the financial rule with its own dates, remainders and flag.
                If faMoveRow.FAInvNumLastState.TaxIsDepreciate Then
                    If BOS.ConvertMode OrElse Not faMoveRow.TaxIsDepreciate Then
                        liqFinDateDifInMonth = DateDiff("m", faMoveRow.FAInvNumLastState.TaxCalcLastDate, DocDate) 'TAX
                        If liqFinDateDifInMonth Then
                            If BOS.ConvertMode AndAlso faMoveRow.TaxDepSum = 0 AndAlso faMoveRow.FAInvNumLastState.TaxFullDepRem >= faMoveRow.FAInvNumLastState.TaxBalRem Then 'From convert model movement AndAlso completed dep/z
                                newRowWithSuchInvNumAdded2 = False
                            Else
                                If faMoveRow.FAInvNumLastState.TaxUslLifeRem - liqFinDateDifInMonth >= 0 Then
                                    .TaxUslLife = -liqFinDateDifInMonth
                                Else
                                    .TaxUslLife = -faMoveRow.FAInvNumLastState.TaxUslLifeRem
                                End If
                                faMoveRow.FAInvNumLastState.TaxUslLifeRem += .TaxUslLife
                            End If
                        End If
                    End If
                End If

                ' In convert mode movement and write-off keep the recorded flags, other types
                ' depreciate in both books except temporary demounting, and deferred-income
                ' depreciation is off. Outside convert mode a write-off keeps the recorded flags
                ' and other types take them from the grid row.
                If BOS.ConvertMode Then
                    If isMovementDoc OrElse isOFFDoc Then 'For from convert mode movement and write off documents
                        .FinIsDepreciate = faMoveRow.FAInvNumLastState.FinIsDepreciate
                        .TaxIsDepreciate = faMoveRow.FAInvNumLastState.TaxIsDepreciate
                    Else
                        .FinIsDepreciate = Not (DocType = DocumentType.FATMP_TemporaryDemountingDoc)
                        .TaxIsDepreciate = .FinIsDepreciate
                    End If
                    .DefIncIsDepreciate = False
                Else
                    If isOFFDoc Then
                        .FinIsDepreciate = faMoveRow.FAInvNumLastState.FinIsDepreciate
                        .TaxIsDepreciate = faMoveRow.FAInvNumLastState.TaxIsDepreciate
                        .DefIncIsDepreciate = faMoveRow.FAInvNumLastState.DefIncIsDepreciate
                    Else
                        .FinIsDepreciate = faMoveRow.FinIsDepreciate
                        .TaxIsDepreciate = faMoveRow.TaxIsDepreciate
                        .DefIncIsDepreciate = faMoveRow.DefIncIsDepreciate
                    End If
                End If

                ' OpID 1 is a placeholder that InnerSave replaces with movID.
                .OpID = 1
            End With

            'if BOS.ConvertMode, for a movement document add the row only when there is depreciation; otherwise always add it
            If Not isMovementDoc OrElse Not BOS.ConvertMode OrElse ((dateDifInMonth OrElse liqFinDateDifInMonth) AndAlso (newRowWithSuchInvNumAdded OrElse newRowWithSuchInvNumAdded2)) Then
                ' Not (a Xor b) is True when the two flags are equal, so data is marked unchanged
                ' when usable life did not move and the flag kept its recorded value; InnerSave
                ' reads these marks to decide whether DocDate becomes the new calculation date.
                If fACalcRow.FinUslLife = 0 AndAlso Not (fACalcRow.FinIsDepreciate Xor faMoveRow.FAInvNumLastState.FinIsDepreciate) Then
                    fACalcRow.FinIsDataChanged = False
                End If

                If fACalcRow.TaxUslLife = 0 AndAlso Not (fACalcRow.TaxIsDepreciate Xor faMoveRow.FAInvNumLastState.TaxIsDepreciate) Then
                    fACalcRow.TaxIsDataChanged = False
                End If
                fACalcList.Add(fACalcRow)
            End If

            ' The new flags go into the last state, so InnerSave passes them to UpdateFARestNew
            ' even when no calc row was added.
            faMoveRow.FAInvNumLastState.FinIsDepreciate = fACalcRow.FinIsDepreciate
            faMoveRow.FAInvNumLastState.TaxIsDepreciate = fACalcRow.TaxIsDepreciate
        Next
        'write-off document
        If isOFFDoc Then
            For Each faMoveRow As FAMoveSpecificationRow In FAMoveList
                fACalcRow = New FACalcRow
                With fACalcRow
                    .InvNumID = faMoveRow.InvNumID
                    .FinUslLife = -faMoveRow.FAInvNumLastState.FinUslLifeRem
                    .FinBalSum = -faMoveRow.FAInvNumLastState.FinBalRem
                    faMoveRow.FAInvNumLastState.FinUslLifeRem += .FinUslLife
                    faMoveRow.FAInvNumLastState.FinBalRem += .FinBalSum

                    'document depreciate
                    .TaxUslLife = -faMoveRow.FAInvNumLastState.TaxUslLifeRem
                    .TaxBalSum = -faMoveRow.FAInvNumLastState.TaxBalRem
                    faMoveRow.FAInvNumLastState.TaxUslLifeRem += .TaxUslLife
                    faMoveRow.FAInvNumLastState.TaxBalRem += .TaxBalSum

                    .FinIsDepreciate = False
                    .TaxIsDepreciate = False
                    .DefIncIsDepreciate = False

                    faMoveRow.FAInvNumLastState.FinIsDepreciate = .FinIsDepreciate
                    faMoveRow.FAInvNumLastState.TaxIsDepreciate = .TaxIsDepreciate

                    .OpID = 2
                    fACalcList.Add(fACalcRow)
                End With
            Next
        End If
        ' The list is replaced only after the whole build, so an exception in the loops leaves the
        ' previous list in place.
        Me.FACalcList = fACalcList
    End Sub

    ''' <summary>
    ''' Builds the amortisation rows that feed Summ and the depreciation entries. Outside convert
    ''' mode one OpID 1 row per grid row carries the sums the state check computed. In convert mode
    ''' the loaded rows are reused with the header department and employee, and a grid row without
    ''' one gets a new row with the recorded expense account and zero sums.
    ''' </summary>
    Private Sub CreateFAAMTList(ByVal isOFFDoc As Boolean)
        Dim fAAMTRow As FAAMTRow
        If Not BOS.ConvertMode Then
            Dim fAAMTList As New List(Of FAAMTRow)
            For Each faMoveRow As FAMoveSpecificationRow In FAMoveList
                fAAMTRow = New FAAMTRow
                With fAAMTRow
                    .InvNumID = faMoveRow.InvNumID
                    .Department = DepartmentOut
                    .EmplIDResp = EmplIDRespOut
                    .ExpSyntAccount = faMoveRow.ExpSyntAccount
                    .DefIncExpSyntAccount = faMoveRow.DefIncExpSyntAccount
                    .FinDepSum = faMoveRow.FinDepSum
                    .TaxDepSum = faMoveRow.TaxDepSum
                    .IsOpAMT = True
                    .OpID = 1
                    fAAMTList.Add(fAAMTRow)
                End With
            Next
            Me.FAAMTList = fAAMTList
        Else
            Dim faAMTDic As New Dictionary(Of Integer, FAAMTRow)
            For Each faRow As FAAMTRow In FAAMTList
                ' Dictionary.Add throws if two loaded amortisation rows share an InvNumID.
                faAMTDic.Add(faRow.InvNumID, faRow)
                faRow.Department = DepartmentOut
                faRow.EmplIDResp = EmplIDRespOut
                faRow.OpID = 1
            Next

            For Each faMoveRow As FAMoveSpecificationRow In FAMoveList
                fAAMTRow = New FAAMTRow
                ' When found, TryGetValue leaves fAAMTRow on the loaded row, so the sums copied
                ' back below come from loaded data; a missing row is added to FAAMTList itself.
                If Not faAMTDic.TryGetValue(faMoveRow.InvNumID, fAAMTRow) Then
                    fAAMTRow = New FAAMTRow
                    With fAAMTRow
                        .InvNumID = faMoveRow.InvNumID
                        .ExpSyntAccount = faMoveRow.FAInvNumLastState.ExpSyntAccount
                        .DefIncExpSyntAccount = ""
                        .IsOpAMT = True
                        .Department = DepartmentOut
                        .EmplIDResp = EmplIDRespOut
                        .OpID = 1
                        FAAMTList.Add(fAAMTRow)
                    End With
                End If
                ' In convert mode the grid row takes its sums from the amortisation row, the
                ' reverse of the normal direction, and deferred-income depreciation is reset to 0.
                faMoveRow.FinDepSum = fAAMTRow.FinDepSum
                faMoveRow.TaxDepSum = fAAMTRow.TaxDepSum
                faMoveRow.DefIncDepSum = 0
            Next
        End If
        ' A write-off also reverses all accumulated depreciation plus this period's: with
        ' FinFullDepRem 600 and FinDepSum 40 the OpID 2 row carries -640.
        If isOFFDoc Then
            For Each faMoveRow As FAMoveSpecificationRow In FAMoveList
                fAAMTRow = New FAAMTRow
                With fAAMTRow
                    .InvNumID = faMoveRow.InvNumID
                    .FinDepSum = -faMoveRow.FAInvNumLastState.FinFullDepRem - faMoveRow.FinDepSum
                    .TaxDepSum = -faMoveRow.FAInvNumLastState.TaxFullDepRem - faMoveRow.TaxDepSum
                    .OpID = 2
                    FAAMTList.Add(fAAMTRow)
                End With
            Next
        End If
    End Sub

    ''' <summary>
    ''' Fields are validated and codes resolved before any list is built. The lists are rebuilt only
    ''' for a posted save of a new, draft or deleted document, because a posted document saved again
    ''' only updates its operation rows in InnerSave. Entries are regenerated from the fresh lists
    ''' before the database writes.
    ''' </summary>
    Public Overrides Sub Store(ByVal sr As StoreRequest)
        Dim isDocDateEqualAMTLastDate As Boolean = False
        Dim isMovementDoc As Boolean = DocType = DocumentType.FAMOV_MovementDoc
        Dim isOFFDoc As Boolean = DocType = DocumentType.FAOFF_WriteOffDoc
        ' True for every non-movement type and in convert mode; it makes the state check skip the
        ' unchanged-movement test.
        Dim checkMoveDocState As Boolean = (Not isMovementDoc OrElse Me.BOS.ConvertMode)

        Me.RemoveIllegalChars()
        ValidateDocFields(sr)
        If Not BOS.ConvertMode Then
            ' Convert mode keeps the IDs ParseBody already set.
            GettingIdentifiersFromCodes()
        End If
        Dim faOperationsList As New List(Of FAOperationRow)

        If Not sr.MakeDraft Then
            If Not StoredInDb OrElse IsDraftOrDeleted Then
                CreateFAOperList(faOperationsList, isOFFDoc)
                FAStateAndSyntheticAccountsValidationInMoveList(sr, checkMoveDocState, isDocDateEqualAMTLastDate)
                ProcessFACalcList(isMovementDoc, isOFFDoc)
                CreateFAAMTList(isOFFDoc)
            End If
        End If
        ' Regenerated entries replace the entry list; an imported document stored in the
        ' regenerate-or-delete mode gets a new entry list from SetNewEntryList when entries are
        ' not regenerated.
        If sr.RegenerateEntries AndAlso ValidateOnRegenerateSystemEntries(sr) Then
            Dim newEntriesList As List(Of EntriesRow) = GenerateSystemEntries()
            SetNewEntryList()
            For Each entriesRow As EntriesRow In newEntriesList
                AddNewEntry(entriesRow)
            Next
        Else

            If sr.IsImported AndAlso sr.StoreMode = Core.StoreMode.WithRegenerateSystemEntriesOrDeleteEntries Then
                SetNewEntryList()
            End If

        End If

        ' When ProcessStoreMode returns True none of the writes below happen.
        If Not ProcessStoreMode(sr) Then
            ' A new document or one whose date changed takes a new order number. Otherwise, when
            ' the date equals some inventory's last amortisation date and
            ' ExistsDocWithBiggerOrderNum reports a match for any row, one new number is taken for
            ' the whole document.
            If Not StoredInDb OrElse DocDate <> OldDocDate Then
                DocOrderNum = GetDocOrderNum()
            ElseIf Not sr.MakeDraft Then
                If isDocDateEqualAMTLastDate Then
                    For Each row As FAMoveSpecificationRow In FAMoveList
                        If ExistsDocWithBiggerOrderNum(BOS, row.InvNumID, row.InvNumCode, DocDate, DocOrderNum) Then
                            DocOrderNum = GetDocOrderNum()
                            Exit For
                        End If
                    Next
                End If
            End If

            ' Rows of the previous stored version are removed before InnerSave writes new ones: a
            ' stored draft drops its draft rows, and a posted document becoming a draft is undone
            ' through InnerDelete with IsDeleteDocument False, which restores each inventory's
            ' rest without deleting the document.
            If StoredInDb Then
                If IsDraftOrDeleted Then
                    InnerDeleteDraft(False, False)
                ElseIf sr.MakeDraft Then 'If it was document
                    InnerDelete(False, False)
                End If
            End If
            ' A single-row document records its inventory ID as CrPartnerID; any other row count
            ' stores -1.
            If FAMoveList.Count = 1 Then
                CrPartnerID = FAMoveList(0).InvNumID
            Else
                CrPartnerID = -1
            End If
            InnerSave(sr, faOperationsList, isOFFDoc)
            MyBase.Store(sr)
            ' After a write the lists held here become FAEngine's lists.
            If IsReloadFAEngineLists AndAlso Not BOS.ConvertMode Then
                FAEngine.FAOperList = FAOperList
                FAEngine.FAMoveList = FAMoveList
                FAEngine.FACalcList = FACalcList
                FAEngine.FAAMTList = FAAMTList
            End If
        End If
    End Sub

    ''' <summary>
    ''' A posted save of a new, draft or deleted document adds the operation rows, swaps the OpID
    ''' placeholders for their IDs, adds move, calc and amortisation rows and rewrites each
    ''' inventory's rest. A posted document already stored only updates its operation rows. A draft
    ''' save sets Summ to 0 and goes through StoreToDraft.
    ''' </summary>
    Private Sub InnerSave(ByVal sr As StoreRequest, ByVal faOperationsList As List(Of FAOperationRow), ByVal isOffDoc As Boolean)
        If Not sr.MakeDraft Then ' if document 
            Summ = CalcFAAMTListSumm()
            If Me.StoredInDb AndAlso Not IsDraftOrDeleted Then
                FAEngine.UpdateFAOperationRow(FAOperList)
            Else
                Dim movID As Long = -1
                Dim writeOffID As Long = -1
                ' The IDs are read from the rows after AddFAOperationRow, so the OpID placeholders
                ' below can only be swapped after this call; for a write-off the second row
                ' supplies writeOffID.
                FAEngine.AddFAOperationRow(faOperationsList)
                movID = faOperationsList(0).OpID
                If isOffDoc Then
                    writeOffID = faOperationsList(1).OpID
                End If
                FAEngine.AddFAMoveRow(movID, FAMoveList)

                'MOVEMENT: Start
                Dim fACalcDic As New Dictionary(Of Integer, FACalcRow)
                ' Only OpID 1 rows are keyed by InvNumID, so fACalcDic describes the movement
                ' part; OpID 2 write-off rows are just re-tagged.
                For Each FACalcListRow As FACalcRow In FACalcList
                    If FACalcListRow.OpID = 1 Then 'movement section
                        FACalcListRow.OpID = movID
                        fACalcDic.Add(FACalcListRow.InvNumID, FACalcListRow)
                    Else  'write-off section
                        FACalcListRow.OpID = writeOffID
                    End If
                Next
                FAEngine.AddFACalcRow(FACalcList)

                'AMT
                For Each FAAMTListRow As FAAMTRow In FAAMTList
                    If FAAMTListRow.OpID = 1 Then 'move
                        FAAMTListRow.OpID = movID
                    Else  'write-off
                        FAAMTListRow.OpID = writeOffID
                    End If
                Next
                FAEngine.AddFAAMTRow(FAAMTList)

                Dim finBalRem, defIncBalRem, taxDepSumm As Decimal
                For Each faMoveRow As FAMoveSpecificationRow In FAMoveList
                    Dim invnum As FAInvNumState = faMoveRow.FAInvNumLastState
                    Dim finIsDepreciate As Boolean
                    Dim taxIsDepreciate As Boolean
                    Dim defIncIsDepreciate As Boolean

                    Dim fACalcRow As New FACalcRow

                    finIsDepreciate = False
                    taxIsDepreciate = False
                    defIncIsDepreciate = False

                    ' Without a movement calc row for the inventory all three changed-flags stay
                    ' False, and the recorded calculation dates and depreciation remainders are
                    ' passed on unchanged.
                    If fACalcDic.Count <> 0 AndAlso fACalcDic.TryGetValue(invnum.InvNumID, fACalcRow) Then
                        finIsDepreciate = fACalcRow.FinIsDataChanged
                        taxIsDepreciate = fACalcRow.TaxIsDataChanged
                        defIncIsDepreciate = fACalcRow.DefIncIsDataChanged
                    End If

                    ' The new state is derived from the document type and the recorded state.
                    invnum.State = BOS.CS.CalculateStateByDocType(DocType, invnum.State)
                    ' Accumulated depreciation after this document is the recorded full remainder
                    ' plus this period's sum, e.g. 600 + 40 = 640; a write-off passes 0 for all
                    ' three. The receiving department and employee become the inventory's
                    ' location, and a write-off blanks every account.
                    finBalRem = If(isOffDoc, 0, invnum.FinFullDepRem + faMoveRow.FinDepSum)
                    taxDepSumm = If(isOffDoc, 0, invnum.TaxFullDepRem + faMoveRow.TaxDepSum)
                    Dim defIncCalcLastDate As Date = faMoveRow.FAInvNumLastState.DefIncCalcLastDate
                    defIncBalRem = faMoveRow.FAInvNumLastState.DefIncFullDepRem
                    Dim defFullBalRem = If(isOffDoc, 0, defIncBalRem + faMoveRow.DefIncDepSum)
                    FAEngine.UpdateFARestNew(faMoveRow.InvNumID, DocDate, invnum.State, DepartmentIn, EmplIDRespIn,
                                             If(isOffDoc, "", faMoveRow.BalSyntAccount),
                                             If(isOffDoc, "", faMoveRow.DepSyntAccount),
                                             If(isOffDoc, "", faMoveRow.ExpSyntAccount),
                                             If(isOffDoc, "", faMoveRow.DefIncBalSyntAccount),
                                             If(isOffDoc, "", faMoveRow.DefIncDepSyntAccount),
                                             If(isOffDoc, "", faMoveRow.DefIncExpSyntAccount),
                                             If(isOffDoc OrElse finIsDepreciate, DocDate, invnum.FinCalcLastDate), invnum.FinBalRem, invnum.FinIsDepreciate, invnum.FinLiqRem, invnum.FinUslLifeRem, If(isOffDoc OrElse finIsDepreciate, finBalRem, invnum.FinDepRem),
                                            If(isOffDoc OrElse taxIsDepreciate, DocDate, invnum.TaxCalcLastDate), invnum.TaxBalRem, invnum.TaxIsDepreciate, invnum.TaxLiqRem, invnum.TaxUslLifeRem, If(isOffDoc OrElse taxIsDepreciate, taxDepSumm, invnum.TaxDepRem),
                                            If(isOffDoc OrElse defIncIsDepreciate, DocDate, defIncCalcLastDate), invnum.DefIncBalRem, invnum.DefIncIsDepreciate, invnum.DefIncUslLifeRem, If(isOffDoc OrElse defIncIsDepreciate, defFullBalRem, invnum.DefIncDepRem),
                                            DocDate, finBalRem, taxDepSumm, defFullBalRem)
                Next
                ' The new operation rows become FAOperList, so entry generation and later header
                ' updates use their IDs.
                FAOperList = faOperationsList
                IsReloadFAEngineLists = True
            End If
        Else
            Summ = 0
            StoreToDraft()
        End If
    End Sub

    ''' <summary>
    ''' Compares every pair of rows by trimmed code and skips a row only against itself, so "A1" and
    ''' "A1 " count as duplicates; the work grows with the square of the row count.
    ''' </summary>
    Private Sub ValidateRepeatedRows()
        For Each row As FAMoveSpecificationRow In FAMoveList
            Dim invNumCode = row.InvNumCode
            For Each currentRow As FAMoveSpecificationRow In FAMoveList
                If Not row Is currentRow AndAlso invNumCode.Trim = currentRow.InvNumCode.Trim Then
                    Throw New ASException(String.Format(Resources.Resources.ValidFAInvNumCodeDuplicated, invNumCode), "FAMoveList")
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Removes one inventory number from the stored document, as draft rows or by undoing its
    ''' posted effect, without deleting the document.
    ''' </summary>
    Public Sub DeleteOneRecord(ByVal intInvNumID As Integer)
        If Me.IsDraftOrDeleted Then
            InnerDeleteDraft(False, False, intInvNumID)
        Else
            InnerDelete(False, False, intInvNumID)
        End If
    End Sub

    ''' <summary>
    ''' A draft or deleted document only drops its rows; a posted one is undone first.
    ''' </summary>
    Public Overrides Sub Delete(Optional ByVal IsFullDelete As Boolean = False)
        If Me.IsDraftOrDeleted Then
            InnerDeleteDraft(IsFullDelete, True)
        Else
            InnerDelete(IsFullDelete, True)
        End If
    End Sub

    ''' <summary>
    ''' Undoes the document for all inventories, or for one when intInvNumID is not -1. Each
    ''' inventory is locked and checked, its last state reloaded, and this document's calc and
    ''' amortisation values subtracted, e.g. a usable-life change of -3 adds 3 back; then the rows
    ''' are deleted and the rest rebuilt from the remaining history.
    ''' </summary>
    Private Sub InnerDelete(ByVal IsFullDelete As Boolean, Optional ByVal IsDeleteDocument As Boolean = True, Optional ByVal intInvNumID As Integer = -1)
        ValidateDeleteOrMakeDraft(intInvNumID)
        Dim fAInvNumState As FAInvNumState
        Dim syntDic As New Dictionary(Of Integer, FAInvNumState)
        For Each faMove As FAMoveSpecificationRow In Me.FAMoveList
            If intInvNumID = -1 OrElse faMove.InvNumID = intInvNumID Then
                faMove.FAInvNumLastState = BOS.CS.GetFAInvNumLastState(faMove.InvNumID)
                ' Dictionary.Add throws if the document holds the same InvNumID twice.
                syntDic.Add(faMove.InvNumID, faMove.FAInvNumLastState)
            End If
        Next

        For Each faCalcRow As FACalcRow In Me.FACalcList
            If intInvNumID = -1 OrElse faCalcRow.InvNumID = intInvNumID Then
                fAInvNumState = New FAInvNumState
                If syntDic.TryGetValue(faCalcRow.InvNumID, fAInvNumState) Then
                    fAInvNumState.FinBalRem -= faCalcRow.FinBalSum
                    fAInvNumState.FinUslLifeRem -= faCalcRow.FinUslLife
                    fAInvNumState.FinLiqRem -= faCalcRow.FinLiqSum

                    fAInvNumState.TaxBalRem -= faCalcRow.TaxBalSum
                    fAInvNumState.TaxUslLifeRem -= faCalcRow.TaxUslLife
                    fAInvNumState.TaxLiqRem -= faCalcRow.TaxLiqSum

                    fAInvNumState.DefIncBalRem -= faCalcRow.DefIncBalSum
                    fAInvNumState.DefIncUslLifeRem -= faCalcRow.DefIncUslLife
                End If
            End If
        Next


        For Each faAMTRow As FAAMTRow In Me.FAAMTList
            If intInvNumID = -1 OrElse faAMTRow.InvNumID = intInvNumID Then
                fAInvNumState = New FAInvNumState
                If syntDic.TryGetValue(faAMTRow.InvNumID, fAInvNumState) Then
                    fAInvNumState.FinFullDepRem -= faAMTRow.FinDepSum
                    fAInvNumState.TaxFullDepRem -= faAMTRow.TaxDepSum
                    fAInvNumState.DefIncFullDepRem -= faAMTRow.DefIncDepSum
                End If
            End If
        Next
        'Delete aeng rows
        If intInvNumID = -1 Then
            'Delete doc
            If IsDeleteDocument Then
                ' Deleting the whole document goes through the base Delete; turning it into a
                ' draft only deletes the FAEngine rows.
                MyBase.Delete(IsFullDelete)
            Else
                FAEngine.DeleteTrans(True, -1)
            End If

            ' Else IsDeleteDocument = False. Meaning that document will just become draft.
        Else
            'Delete selected row
            FAEngine.DeleteTrans(True, intInvNumID)
        End If

        'Restore FA state
        Dim faMoveRow As FAMoveSpecificationRow = Nothing
        Dim state As String = "" : Dim department As String = ""
        Dim emplIDResp As Integer = -1
        Dim dfinDepSumm As Decimal = 0
        Dim dtaxDepSumm As Decimal = 0
        Dim defIncDepSumm As Decimal = 0
        Dim defIncIsDepreciate As Boolean
        Dim finIsDepreciate As Boolean
        Dim finLastDocID As Guid
        Dim finLastDocDate As Date
        Dim amtLastDocDate As Date
        Dim taxIsDepreciate As Boolean
        Dim taxLastDocID As Guid
        Dim taxLastDocDate As Date
        Dim lastMovDate As Date
        Dim lastFADepCalcDate As Date


        For Each de As KeyValuePair(Of Integer, FAInvNumState) In syntDic
            fAInvNumState = de.Value
            If intInvNumID = -1 OrElse fAInvNumState.InvNumID = intInvNumID Then
                state = ""
                ' These calculation-document lookups run after the rows were deleted above.
                BOS.CS.GetFAFinLastCalcDocument(fAInvNumState.InvNumID, finIsDepreciate, finLastDocID, finLastDocDate, False)
                BOS.CS.GetFATaxLastCalcDocument(fAInvNumState.InvNumID, taxIsDepreciate, taxLastDocID, taxLastDocDate, False)
                lastFADepCalcDate = Date.MinValue
                ' An inventory with no remaining financial or tax calculation document is reported
                ' as missing and the delete stops there.
                If finLastDocID = Guid.Empty OrElse taxLastDocID = Guid.Empty Then
                    Throw New ASException(String.Format(Resources.Resources.FAInvNumNotExist, fAInvNumState.InvNumCode.Trim))
                End If
                ' The restored state is the one the document type requires beforehand, matching
                ' the state check on save: put into operation "1", temporary demounting "2",
                ' return to operation "3". Movement and write-off take the state implied by the
                ' last state-changing document's type and keep the recorded state when that yields
                ' none.
                Select Case DocType
                    Case DocumentType.FAPIO_PuttingIntoOperationDoc
                        state = "1"
                    Case DocumentType.FATMP_TemporaryDemountingDoc
                        state = "2"
                    Case DocumentType.FARIO_ReturnInOperationDoc
                        state = "3"
                    Case Else 'FAMOV_Movement & FAOFF_WriteOffDoc
                        'Bring Calc amt state back as of AMT last Doc 
                        Dim newLastDocId As Guid
                        BOS.CS.GetFALastCalcDocumentWithChangeState(fAInvNumState.InvNumID, fAInvNumState.InvNumCode, newLastDocId)
                        state = BOS.CS.CalculateStateByDocType(BOS.CS.GetDocumentDocType(newLastDocId), "")
                        If String.IsNullOrWhiteSpace(state) Then
                            state = fAInvNumState.State
                        End If
                End Select

                'in case with deleting movement docs of one inventory number this code works better
                BOS.CS.GetFALastMoveDocument(fAInvNumState.InvNumID, faMoveRow, department, emplIDResp, lastMovDate)

                ' Location and accounts come from the last movement document, the amortisation
                ' date from the last amortisation document, and the depreciation sums are those
                ' recorded up to the highest operation of each last calculation document.
                BOS.CS.GetFALastAMTDocument(fAInvNumState.InvNumID, fAInvNumState.InvNumCode, Nothing, amtLastDocDate, 0)

                BOS.CS.GetFinDepreciationSummsUptoOpID(fAInvNumState.InvNumID, BOS.CS.GetMaxOpIDByDocGuid(finLastDocID), dfinDepSumm)
                BOS.CS.GetTaxDepreciationSummsUptoOpID(fAInvNumState.InvNumID, BOS.CS.GetMaxOpIDByDocGuid(taxLastDocID), dtaxDepSumm)

                ' The rest is rewritten with lastMovDate as the movement date and the remainders
                ' adjusted above; lastFADepCalcDate holds Date.MinValue, which equals Nothing for
                ' a Date, so the deferred-income date passed is the recorded DefIncCalcLastDate.
                FAEngine.UpdateFARestNew(fAInvNumState.InvNumID,
                 lastMovDate, state, department,
                 emplIDResp,
                            faMoveRow.BalSyntAccount,
                            faMoveRow.DepSyntAccount,
                            faMoveRow.ExpSyntAccount,
                            faMoveRow.DefIncBalSyntAccount,
                            faMoveRow.DefIncDepSyntAccount,
                            faMoveRow.DefIncExpSyntAccount,
                            finLastDocDate,
                            fAInvNumState.FinBalRem, finIsDepreciate, fAInvNumState.FinLiqRem, fAInvNumState.FinUslLifeRem, dfinDepSumm,
                            taxLastDocDate, fAInvNumState.TaxBalRem, taxIsDepreciate, fAInvNumState.TaxLiqRem, fAInvNumState.TaxUslLifeRem, dtaxDepSumm,
                            If(lastFADepCalcDate = Nothing, fAInvNumState.DefIncCalcLastDate, lastFADepCalcDate), fAInvNumState.DefIncBalRem, defIncIsDepreciate, fAInvNumState.DefIncUslLifeRem, defIncDepSumm,
                            amtLastDocDate, fAInvNumState.FinFullDepRem, fAInvNumState.TaxFullDepRem, fAInvNumState.DefIncFullDepRem)
            End If
        Next

        ' A whole-document delete that is not full writes the rows again as draft rows, so the
        ' document remains as a draft.
        If intInvNumID = -1 AndAlso IsDeleteDocument AndAlso Not IsFullDelete Then
            StoreToDraft()
        End If
    End Sub

    ''' <summary>
    ''' Locks each affected inventory for the transaction and lets ValidateDeleteDocByInvNumID
    ''' refuse the delete or draft change before any data is touched.
    ''' </summary>
    Private Sub ValidateDeleteOrMakeDraft(Optional ByVal intInvNumID As Integer = -1)
        For Each FAMoveRow As FAMoveSpecificationRow In FAMoveList
            If intInvNumID = -1 OrElse FAMoveRow.InvNumID = intInvNumID Then
                BOS.AppLock("FAInvNum", FAMoveRow.InvNumID.ToString, String.Format(Resources.Resources.FAInvNumResourceLocked, FAMoveRow.InvNumCode), "Exclusive", "Transaction", 0, "public")
                BOS.CS.ValidateDeleteDocByInvNumID(FAMoveRow.InvNumID, FAMoveRow.InvNumCode, Me)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes the draft form: one operation row, then draft move and amortisation rows under its
    ''' ID, with no state checks or rest updates. A write-off here gets op "OFF" on its single row
    ''' with a blank receiving department and employee -1, which is why Load leaves DepartmentIn
    ''' alone for a draft write-off.
    ''' </summary>
    Private Sub StoreToDraft()
        Dim isOFFDoc As Boolean = (DocType = DocumentType.FAOFF_WriteOffDoc)
        Dim faOperationsList As New List(Of FAOperationRow)
        Dim fAOperationRow As New FAOperationRow
        With fAOperationRow
            .Date = DocDate
            Select Case DocType
                Case DocumentType.FAMOV_MovementDoc
                    .Op = "MOV"
                Case DocumentType.FAPIO_PuttingIntoOperationDoc
                    .Op = "PIO"
                Case DocumentType.FARIO_ReturnInOperationDoc
                    .Op = "RIO"
                Case DocumentType.FATMP_TemporaryDemountingDoc
                    .Op = "TMP"
                Case DocumentType.FAOFF_WriteOffDoc
                    .Op = "OFF"
                Case DocumentType.FAAMT_AmortisationDoc
            End Select
            .DepartmentOut = DepartmentOut
            .DepartmentIn = If(isOFFDoc, "", DepartmentIn)
            .EmplIDRespOut = EmplIDRespOut
            .EmplIDRespIn = If(isOFFDoc, -1, EmplIDRespIn)
            faOperationsList.Add(fAOperationRow)
        End With
        FAEngine.AddFAOperationRow(faOperationsList)
        'MOVEMENT Start
        Dim movID As Long = -1
        movID = faOperationsList(0).OpID

        Dim faAMTList As New List(Of FAAMT_Amortisation.FAAmortSpecificationRow)
        For Each FAMoveListRow As FAMoveSpecificationRow In Me.FAMoveList
            ' Inventory IDs are resolved and locked here because a draft save skips the state
            ' check that does so for posted saves.
            FAMoveListRow.InvNumID = GetInvNumIDFromInvNumCode(BOS, FAMoveListRow.InvNumCode)
            BOS.AppLock("FAInvNum", FAMoveListRow.InvNumID.ToString, String.Format(Resources.Resources.FAInvNumResourceLocked, FAMoveListRow.InvNumCode), "Exclusive", "Transaction", 0, "public")
            ' Draft amortisation rows carry only the inventory and the expense accounts, no sums.
            Dim faAMtRow = New FAAMT_Amortisation.FAAmortSpecificationRow(Me)
            faAMtRow.InvNumID = FAMoveListRow.InvNumID
            faAMtRow.ExpSyntAccount = FAMoveListRow.ExpSyntAccount
            faAMtRow.DefIncExpSyntAccount = FAMoveListRow.DefIncExpSyntAccount
            faAMTList.Add(faAMtRow)
        Next

        FAEngine.AddFADraftMoveRow(movID, FAMoveList)
        FAEngine.AddFADraftAMTRow(movID, faAMTList)
        FAOperList = faOperationsList
        IsReloadFAEngineLists = True
    End Sub

    ''' <summary>
    ''' Draft rows hold no rest changes, so deleting only removes rows.
    ''' </summary>
    Private Sub InnerDeleteDraft(ByVal IsFullDelete As Boolean, Optional ByVal IsDeleteDocument As Boolean = True, Optional ByVal intInvNumID As Integer = -1)
        If intInvNumID = -1 Then
            If IsDeleteDocument Then
                MyBase.Delete(IsFullDelete)
            Else
                FAEngine.DeleteTrans(True, -1)
            End If
        Else
            FAEngine.DeleteTrans(True, intInvNumID)
        End If
    End Sub

    ''' <summary>
    ''' The clone is a new unsaved document; CopyDoc copies the header, employee codes rather than
    ''' IDs, rows and, when allowed, entries, but not DocNum.
    ''' </summary>
    Friend Overrides Function Clone() As Document
        Dim clonedDoc = New FAMOV_Movement(BOS)
        CopyDoc(clonedDoc)
        Return clonedDoc
    End Function

    Protected Sub CopyDoc(ByVal clonedDoc As FAMOV_Movement)
        With clonedDoc
            .DocDate = Me.DocDate
            .DepartmentOut = Me.DepartmentOut
            .DepartmentIn = Me.DepartmentIn
            .ResponsePersonOutCode = Me.ResponsePersonOutCode
            .ResponsePersonInCode = Me.ResponsePersonInCode
            .AnalyticGroup1 = Me.AnalyticGroup1
            .AnalyticGroup2 = Me.AnalyticGroup2
            .Comment = Me.Comment
            Dim clonedMoveDocRow As FAMoveSpecificationRow
            For Each moveDocRow As FAMoveSpecificationRow In Me.FAMoveList
                ' Each row is copied into a new row owned by the clone.
                clonedMoveDocRow = New FAMoveSpecificationRow(clonedDoc)
                moveDocRow.Clone(clonedMoveDocRow)
                clonedDoc.FAMoveList.Add(clonedMoveDocRow)
            Next

            ' Entries are copied only when the CopyDocumentEntries parameter is set and the source
            ' entries were edited by hand; system entries are left to regeneration.
            If Me.BOS.Params.CopyDocumentEntries Then
                If Me.EntryState = EntryStates.ManualEdited Then
                    If Me.GetStoredEntriesList.Count > 0 Then
                        For Each entriesRow As EntriesRow In Me.GetStoredEntriesList
                            clonedDoc.AddNewEntry(entriesRow.Clone(clonedDoc))
                        Next
                    End If
                End If
            End If
        End With

    End Sub

    ''' <summary>
    ''' An analytic code is filled only for a cached account that carries that analytic, using the
    ''' document's trimmed analytic group; an unknown account gets blanks.
    ''' </summary>
    Private Sub DefineAnalytic1Analytic2ForAccount(ByVal account As String, ByRef analytic1Code As String, ByRef analytic2Code As String)
        Dim accountCaheRow As QuataVik.Accountant.BusinessObjects.Directories.AccountsCacheRow = Me.BOS.Cache.Accounts.GetAccountByCode(account, False)
        If Not accountCaheRow Is Nothing Then
            analytic1Code = If(accountCaheRow.Analytic1, AnalyticGroup1.Trim(), "")
            analytic2Code = If(accountCaheRow.Analytic2, AnalyticGroup2.Trim(), "")
        Else
            analytic1Code = ""
            analytic2Code = ""
        End If
    End Sub

    ''' <summary>
    ''' Builds entries from the saved lists: depreciation first, then movement or write-off entries.
    ''' When FAOperList is empty the history lookups keyed by FAOperList(0).OpID are skipped,
    ''' leaving the previous-account sides unset.
    ''' </summary>
    Public Overrides Function GenerateSystemEntries() As List(Of EntriesRow)
        Dim entriesBindingList As New List(Of EntriesRow)
        Dim faOperListIsEmpty As Boolean = FAOperList.Count = 0
        BOS.Cache.Accounts.ReloadIfNecessary()

        GenerateDepreciationEntries(entriesBindingList, faOperListIsEmpty)

        If DocType <> DocumentType.FAOFF_WriteOffDoc Then
            GenerateFAMoveEntries(entriesBindingList, faOperListIsEmpty)
        Else
            GenerateFAOffEntries(entriesBindingList, faOperListIsEmpty)
        End If
        CompactEntries(entriesBindingList)
        DeleteRowsWithSameDbCr(entriesBindingList)
        Return entriesBindingList
    End Function

    ''' <summary>
    ''' One entry per amortisation row with non-zero FinDepSum and IsOpAMT set: debit the row's
    ''' expense account and credit the depreciation account the inventory had before this operation,
    ''' for FinDepSum.
    ''' </summary>
    Private Sub GenerateDepreciationEntries(ByVal EntriesBindingList As List(Of EntriesRow), ByVal faOperListIsEmpty As Boolean)
        Dim finPrevSyntAcounts As FAMoveSpecificationRow = Nothing
        For Each FAAMTRow As FAAMTRow In FAAMTList
            If FAAMTRow.FinDepSum = 0 OrElse Not FAAMTRow.IsOpAMT Then Continue For
            If Not faOperListIsEmpty Then
                finPrevSyntAcounts = BOS.CS.GetPreviousSyntAccountsByOpID(FAAMTRow.InvNumID, FAOperList(0).OpID)
            End If

            Dim entriesRow As New EntriesRow(Me)
            With entriesRow
                .SyntAccountCodeDb = FAAMTRow.ExpSyntAccount
                If ParamAnalyticsCount Then
                    If Not String.IsNullOrWhiteSpace(.SyntAccountCodeDb) Then
                        DefineAnalytic1Analytic2ForAccount(.SyntAccountCodeDb, .Analytic1CodeDb, .Analytic2CodeDb)
                    End If
                End If

                .PartCodeDb = ""
                .CurrCodeDb = BOS.NCC

                If finPrevSyntAcounts IsNot Nothing Then
                    .SyntAccountCodeCr = finPrevSyntAcounts.DepSyntAccount
                    If ParamAnalyticsCount Then
                        If Not String.IsNullOrWhiteSpace(.SyntAccountCodeCr) Then
                            DefineAnalytic1Analytic2ForAccount(.SyntAccountCodeCr, .Analytic1CodeCr, .Analytic2CodeCr)
                        End If
                    End If
                End If
                .PartCodeCr = ""
                .CurrCodeCr = BOS.NCC
                .SummNCC = FAAMTRow.FinDepSum
                .SummCurr = .SummNCC

                .Comment = Comment
                .IsSystemGenerated = True
                EntriesBindingList.Add(entriesRow)
            End With
        Next
    End Sub

    ''' <summary>
    ''' Per grid row one entry moves the balance remainder as of the operation from the previous
    ''' balance account (credit) to the new one (debit); when depreciation up to the operation is
    ''' non-zero, a second entry moves it from the previous depreciation account (debit) to the new
    ''' one (credit).
    ''' </summary>
    Private Sub GenerateFAMoveEntries(ByVal EntriesBindingList As List(Of EntriesRow), ByVal faOperListIsEmpty As Boolean)
        Dim fAInvNumState As FAInvNumState = Nothing
        Dim finPrevSyntAcounts As FAMoveSpecificationRow = Nothing
        Dim finDepSumm, taxDepSumm, defIncDepSumm As Decimal

        For Each FAMoveRow As FAMoveSpecificationRow In FAMoveList
            finDepSumm = 0
            taxDepSumm = 0
            defIncDepSumm = 0
            If Not faOperListIsEmpty Then
                finPrevSyntAcounts = BOS.CS.GetPreviousSyntAccountsByOpID(FAMoveRow.InvNumID, FAOperList(0).OpID)
                BOS.CS.GetDepreciationSummsUptoOpID(FAMoveRow.InvNumID, FAOperList(0).OpID, finDepSumm, taxDepSumm, defIncDepSumm)
                fAInvNumState = BOS.CS.GetCalcSummsUpToByOpID(FAMoveRow.InvNumID, New FAInvNumState(), FAOperList(0).OpID, False)
            End If

            Dim entriesRow As New EntriesRow(Me)
            With entriesRow

                .SyntAccountCodeDb = FAMoveRow.BalSyntAccount
                If ParamAnalyticsCount Then
                    If Not String.IsNullOrWhiteSpace(.SyntAccountCodeDb) Then
                        DefineAnalytic1Analytic2ForAccount(.SyntAccountCodeDb, .Analytic1CodeDb, .Analytic2CodeDb)
                    End If
                End If

                .PartCodeDb = ""
                .CurrCodeDb = BOS.NCC
                If Not finPrevSyntAcounts Is Nothing Then
                    .SyntAccountCodeCr = finPrevSyntAcounts.BalSyntAccount
                    If ParamAnalyticsCount Then
                        If Not String.IsNullOrWhiteSpace(.SyntAccountCodeCr) Then
                            DefineAnalytic1Analytic2ForAccount(.SyntAccountCodeCr, .Analytic1CodeCr, .Analytic2CodeCr)
                        End If
                    End If
                End If
                .PartCodeCr = ""
                .CurrCodeCr = BOS.NCC
                If fAInvNumState IsNot Nothing Then
                    .SummNCC = fAInvNumState.FinBalRem
                End If
                .SummCurr = .SummNCC

                .Comment = Comment
                .IsSystemGenerated = True
                EntriesBindingList.Add(entriesRow)
            End With
            ' The Decimal is tested as a Boolean, so any non-zero sum, negative included, adds the
            ' entry; unlike the balance entry, it gets no analytic codes.
            If finDepSumm Then
                entriesRow = New EntriesRow(Me)
                With entriesRow
                    If Not finPrevSyntAcounts Is Nothing Then
                        .SyntAccountCodeDb = finPrevSyntAcounts.DepSyntAccount
                    End If
                    .PartCodeDb = ""
                    .CurrCodeDb = BOS.NCC
                    .SyntAccountCodeCr = FAMoveRow.DepSyntAccount
                    .PartCodeCr = ""
                    .CurrCodeCr = BOS.NCC
                    .SummNCC = finDepSumm
                    .SummCurr = .SummNCC

                    .Comment = Comment
                    .IsSystemGenerated = True
                    EntriesBindingList.Add(entriesRow)
                End With
            End If
        Next
    End Sub

    ''' <summary>
    ''' Write-off entries use the accounts before the operation: depreciation up to it clears the
    ''' depreciation account against the balance account, and any remaining book value goes from the
    ''' balance account to the FAOFFPRTExpAcc expense account. Example: balance 1000 and
    ''' depreciation 640 give entries of 640 and 360.
    ''' </summary>
    Private Sub GenerateFAOffEntries(ByVal entriesBindingList As List(Of EntriesRow), ByVal faOperListIsEmpty As Boolean)
        Dim fAInvNumState As FAInvNumState = Nothing
        Dim finPrevSyntAcounts As FAMoveSpecificationRow = Nothing

        Dim finDepSumm, taxDepSumm, defIncDepSumm As Decimal
        For Each faMoveRow As FAMoveSpecificationRow In FAMoveList
            finDepSumm = 0
            taxDepSumm = 0
            defIncDepSumm = 0
            If Not faOperListIsEmpty Then
                finPrevSyntAcounts = BOS.CS.GetPreviousSyntAccountsByOpID(faMoveRow.InvNumID, FAOperList(0).OpID)
                BOS.CS.GetDepreciationSummsUptoOpID(faMoveRow.InvNumID, FAOperList(0).OpID, finDepSumm, taxDepSumm, defIncDepSumm)
                fAInvNumState = BOS.CS.GetCalcSummsUpToByOpID(faMoveRow.InvNumID, New FAInvNumState(), FAOperList(0).OpID, False)
            End If

            If finDepSumm > 0 Then
                Dim entriesRow As New EntriesRow(Me)
                With entriesRow
                    If Not finPrevSyntAcounts Is Nothing Then
                        .SyntAccountCodeDb = finPrevSyntAcounts.DepSyntAccount
                        If ParamAnalyticsCount Then
                            If Not String.IsNullOrWhiteSpace(.SyntAccountCodeDb) Then
                                DefineAnalytic1Analytic2ForAccount(.SyntAccountCodeDb, .Analytic1CodeDb, .Analytic2CodeDb)
                            End If
                        End If

                        .SyntAccountCodeCr = finPrevSyntAcounts.BalSyntAccount
                        If ParamAnalyticsCount Then
                            If Not String.IsNullOrWhiteSpace(.SyntAccountCodeCr) Then
                                DefineAnalytic1Analytic2ForAccount(.SyntAccountCodeCr, .Analytic1CodeCr, .Analytic2CodeCr)
                            End If
                        End If
                    End If
                    .PartCodeDb = ""
                    .CurrCodeDb = BOS.NCC
                    .PartCodeCr = ""
                    .CurrCodeCr = BOS.NCC
                    .SummNCC = finDepSumm
                    .SummCurr = .SummNCC

                    .Comment = Comment
                    .IsSystemGenerated = True
                    entriesBindingList.Add(entriesRow)
                End With
            End If
            If Not fAInvNumState Is Nothing Then
                ' No residual entry is made when depreciation already covers the balance.
                If (fAInvNumState.FinBalRem - finDepSumm) > 0 Then
                    Dim entriesRow As New EntriesRow(Me)
                    With entriesRow
                        .SyntAccountCodeDb = BOS.Params.FAOFFPRTExpAcc
                        If ParamAnalyticsCount Then
                            If Not String.IsNullOrWhiteSpace(.SyntAccountCodeDb) Then
                                DefineAnalytic1Analytic2ForAccount(.SyntAccountCodeDb, .Analytic1CodeDb, .Analytic2CodeDb)
                            End If
                        End If
                        .PartCodeDb = ""
                        .CurrCodeDb = BOS.NCC
                        If Not finPrevSyntAcounts Is Nothing Then
                            .SyntAccountCodeCr = finPrevSyntAcounts.BalSyntAccount
                            If ParamAnalyticsCount Then
                                If Not String.IsNullOrWhiteSpace(.SyntAccountCodeCr) Then
                                    DefineAnalytic1Analytic2ForAccount(.SyntAccountCodeCr, .Analytic1CodeCr, .Analytic2CodeCr)
                                End If
                            End If
                        End If
                        .PartCodeCr = ""
                        .CurrCodeCr = BOS.NCC
                        .SummNCC = fAInvNumState.FinBalRem - finDepSumm
                        .SummCurr = .SummNCC

                        .Comment = Comment
                        .IsSystemGenerated = True
                        entriesBindingList.Add(entriesRow)
                    End With
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Export produces a single exchange object with the header and, per row, the inventory code
    ''' and the balance, depreciation and expense accounts; deferred-income accounts and flags are
    ''' not exported.
    ''' </summary>
    Public Overrides Function PrepareToExport() As ExchangeBase()
        Dim docInnerMove As New Exchange.FAMovement
        CopyDocForExport(docInnerMove)
        With docInnerMove
            .Specification = New List(Of QuataVik.Accountant.BusinessObjects.Exchange.FAMoveSpecificationRow)
            Dim moveDocMoveSpec As QuataVik.Accountant.BusinessObjects.Exchange.FAMoveSpecificationRow
            For Each moveRowSpec As FAMoveSpecificationRow In FAMoveList
                moveDocMoveSpec = New Exchange.FAMoveSpecificationRow
                With moveDocMoveSpec
                    .InvNumCode = moveRowSpec.InvNumCode
                    .BalSyntAccount = moveRowSpec.BalSyntAccount
                    .DepSyntAccount = moveRowSpec.DepSyntAccount
                    .ExpSyntAccount = moveRowSpec.ExpSyntAccount
                End With
                .Specification.Add(moveDocMoveSpec)
            Next
        End With
        Return {docInnerMove}
    End Function

    Protected Sub CopyDocForExport(ByVal DocMoveInner As Exchange.FAMovement)
        With DocMoveInner
            .DocumentDate = Me.DocDate
            .DocumentNumber = Me.DocNum
            .DepartmentOut = Me.DepartmentOut
            .ResponsePersonCodeOut = Me.ResponsePersonOutCode
            .DepartmentIn = Me.DepartmentIn
            .ResponsePersonCodeIn = Me.ResponsePersonInCode
            .AnalyticGroup1 = Me.AnalyticGroup1
            .AnalyticGroup2 = Me.AnalyticGroup2
            .Comment = Me.Comment
            ' IsDraft reads IsDraftOrDeleted, so it is True for deleted documents too; IsDeleted
            ' tells them apart.
            .IsDraft = Me.IsDraftOrDeleted
            .IsDeleted = Me.IsDeleted
            ' System entries count as present in either system-generated entry state.
            .DocHasSystemEntries = CShort(Me.EntryState).Inlist({CShort(EntryStates.SystemGenerated_Draft), CShort(EntryStates.SystemGenerated_Processed)})
            .ManualEntriesList = Me.GetManualEntriesList
        End With
    End Sub

    ''' <summary>
    ''' Grid row of the document; besides the grid columns it carries data filled during save: the
    ''' last recorded state and the computed depreciation sums.
    ''' </summary>
    Public Class FAMoveSpecificationRow
        Inherits DocumentGridRow

        ''' <summary>
        ''' Registers the column validators once for the type; only these four columns are checked.
        ''' </summary>
        Shared Sub New()
            Dim propertyValidators = New Dictionary(Of String, Action(Of DocumentGridRow, DevExpress.XtraEditors.DXErrorProvider.ErrorInfo))
            propertyValidators.Add("InvNumCode",
                Sub(row As DocumentGridRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
                    ValidateCode(row, info)
                End Sub)
            propertyValidators.Add("BalSyntAccount",
                Sub(row As DocumentGridRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
                    ValidateBalSyntAccount(row, info)
                End Sub)
            propertyValidators.Add("DepSyntAccount",
            Sub(row As DocumentGridRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
                ValidateDepSyntAccount(row, info)
            End Sub)
            propertyValidators.Add("ExpSyntAccount",
            Sub(row As DocumentGridRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
                ValidateExpSyntAccount(row, info)
            End Sub)
            RegisterPropertyValidators(GetType(FAMoveSpecificationRow), True, propertyValidators)
        End Sub

        Public Sub New()
        End Sub

        Public Sub New(ByVal po As PersistableObject)
            MyBase.New(po)
        End Sub

        Private _invNumCode As String = String.Empty
        <DocumentGridColumn("InvNumCode")>
        Public Property InvNumCode As String
            Get
                Return _invNumCode
            End Get
            Set(ByVal value As String)
                ' Only a real change resets the column's force-validation bit; assigning the same
                ' value leaves it as it was, and the account setters below follow the same
                ' pattern.
                If _invNumCode <> value Then
                    ResetForceValidationBit("InvNumCode")
                    _invNumCode = value
                End If
            End Set
        End Property

        <DocumentGridColumn("InvNumID")>
        Public Property InvNumID As Integer

        Private _balSyntAccount As String = String.Empty
        <DocumentGridColumn("BalSyntAccount")>
        Public Property BalSyntAccount As String
            Get
                Return _balSyntAccount
            End Get
            Set(ByVal value As String)
                If _balSyntAccount <> value Then
                    ResetForceValidationBit("BalSyntAccount")
                    _balSyntAccount = value
                End If
            End Set
        End Property

        Private Property _depSyntAccount As String = String.Empty
        <DocumentGridColumn("DepSyntAccount")>
        Public Property DepSyntAccount As String
            Get
                Return _depSyntAccount
            End Get
            Set(ByVal value As String)
                If _depSyntAccount <> value Then
                    ResetForceValidationBit("DepSyntAccount")
                    _depSyntAccount = value
                End If
            End Set
        End Property

        Private _expSyntAccount As String = String.Empty
        <DocumentGridColumn("ExpSyntAccount")>
        Public Property ExpSyntAccount As String
            Get
                Return _expSyntAccount
            End Get
            Set(ByVal value As String)
                If _expSyntAccount <> value Then
                    ResetForceValidationBit("ExpSyntAccount")
                    _expSyntAccount = value
                End If
            End Set
        End Property

        Private _defIncBalSyntAccount As String = String.Empty
        <DocumentGridColumn("DefIncBalSyntAccount")>
        Public Property DefIncBalSyntAccount As String
            Get
                Return _defIncBalSyntAccount
            End Get
            Set(ByVal value As String)
                If _defIncBalSyntAccount <> value Then
                    ResetForceValidationBit("DefIncBalSyntAccount")
                    _defIncBalSyntAccount = value
                End If
            End Set
        End Property

        Private Property _defIncDepSyntAccount As String = String.Empty
        <DocumentGridColumn("DefIncDepSyntAccount")>
        Public Property DefIncDepSyntAccount As String
            Get
                Return _defIncDepSyntAccount
            End Get
            Set(ByVal value As String)
                If _defIncDepSyntAccount <> value Then
                    ResetForceValidationBit("DefIncDepSyntAccount")
                    _defIncDepSyntAccount = value
                End If
            End Set
        End Property

        Private _defIncExpSyntAccount As String = String.Empty
        <DocumentGridColumn("DefIncExpSyntAccount")>
        Public Property DefIncExpSyntAccount As String
            Get
                Return _defIncExpSyntAccount
            End Get
            Set(ByVal value As String)
                If _defIncExpSyntAccount <> value Then
                    ResetForceValidationBit("DefIncExpSyntAccount")
                    _defIncExpSyntAccount = value
                End If
            End Set
        End Property

        <DocumentGridColumn("FinIsDepreciate")>
        Public Property FinIsDepreciate As Boolean

        <DocumentGridColumn("TaxIsDepreciate")>
        Public Property TaxIsDepreciate As Boolean

        <DocumentGridColumn("DefIncIsDepreciate")>
        Public Property DefIncIsDepreciate As Boolean

        <DocumentGridColumn("RowNum")>
        Public Property RowNum As Integer

        Public Property InvNumCaption As String = ""
        ''' <summary>
        ''' Filled by the state check on save or by InnerDelete and then changed in place by
        ''' ProcessFACalcList.
        ''' </summary>
        Public Property FAInvNumLastState As FAInvNumState
        ''' <summary>
        ''' Depreciation computed during save, or copied from the amortisation rows in convert mode.
        ''' </summary>
        Public Property FinDepSum As Decimal = 0.0
        Public Property TaxDepSum As Decimal = 0.0
        Public Property DefIncDepSum As Decimal = 0.0

        ''' <summary>
        ''' The existence check runs only if the empty-code check raised no critical error.
        ''' </summary>
        Private Shared Sub ValidateCode(ByVal row As FAMoveSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            PropertyValidators.EmptyStringValidate(row.InvNumCode, info, Resources.Resources.FAInvNum)
            If info.ErrorType <> DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical Then
                PropertyValidator.ValidateInvNumCode(row.PO.BOSBase, row.InvNumCode, info)
            End If
        End Sub

        ''' <summary>
        ''' The balance account is required and must be a leaf account; the check uses the database
        ''' cache when the owning document has CheckDBCacheRelevance set.
        ''' </summary>
        Private Shared Sub ValidateBalSyntAccount(ByVal row As FAMoveSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            PropertyValidators.EmptyStringValidate(row.BalSyntAccount, info, Resources.Resources.FAFirstCostAcc)
            If String.IsNullOrWhiteSpace(row.BalSyntAccount) Then Exit Sub
            PropertyValidator.ValidateLeafAccount(row.PO.BOSBase, row.BalSyntAccount, info, row.PO.CheckDBCacheRelevance)
        End Sub

        ''' <summary>
        ''' Depreciation and expense accounts may be blank here and must be leaf accounts when
        ''' filled; the state check on save requires both once depreciation is positive.
        ''' </summary>
        Private Shared Sub ValidateDepSyntAccount(ByVal row As FAMoveSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            If String.IsNullOrWhiteSpace(row.DepSyntAccount) Then Exit Sub
            PropertyValidator.ValidateLeafAccount(row.PO.BOSBase, row.DepSyntAccount, info, row.PO.CheckDBCacheRelevance)
        End Sub

        Private Shared Sub ValidateExpSyntAccount(ByVal row As FAMoveSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            If String.IsNullOrWhiteSpace(row.ExpSyntAccount) Then Exit Sub
            PropertyValidator.ValidateLeafAccount(row.PO.BOSBase, row.ExpSyntAccount, info, row.PO.CheckDBCacheRelevance)
        End Sub

    End Class

End Class
