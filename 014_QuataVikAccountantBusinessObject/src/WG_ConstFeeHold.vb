' Keeps a payroll document that lists one fee or hold code against many employees, and turns its
' rows into payroll entries, a stored row list, accounting transactions and, optionally, salary
' recalculation. Store drives the work: it validates the document, resolves employee IDs, and
' writes one entry per row for ordinary documents, or the '971' and '951' entries through
' StorePaymentsDoc for the two payment types. It then rewrites the row list and makes
' transactions. InnerDelete undoes the same steps in reverse, reading the stored employee IDs
' before the list is removed. EmplList, EmplCalcSalaryList and the engine's WGEntriesRowsList are
' shared between these methods, and their contents depend on which of them ran last.
Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Engines
Imports QuataVik.Accountant.BusinessObjects.Exchange
Imports DevExpress.XtraEditors.DXErrorProvider

Public Class WG_ConstFeeHold
    Inherits Document

    Private _FeeHoldCode As String = ""
    Public Property FeeHoldCode() As String
        Get
            Return _FeeHoldCode
        End Get
        Set(ByVal value As String)
            _FeeHoldCode = value
        End Set
    End Property

    Private _Department As String = ""
    Public Property Department() As String
        Get
            Return _Department
        End Get
        Set(ByVal value As String)
            _Department = value
        End Set
    End Property

    ''' <summary>
    ''' For the payment types this is the month being paid; ValidateDelete and
    ''' ProcessPaymentsForDelete use its first day when they look up '971' and '951' rows.
    ''' </summary>
    Private _CalcDate As Date?
    Public Property CalcDate() As Date?
        Get
            Return _CalcDate
        End Get
        Set(ByVal value As Date?)
            _CalcDate = value
        End Set
    End Property

    ''' <summary>
    ''' Optional; Store rejects a value earlier than DocDate and skips the check when it is Nothing.
    ''' </summary>
    Private _TransDate As Date?
    Public Property TransDate() As Date?
        Get
            Return _TransDate
        End Get
        Set(ByVal value As Date?)
            _TransDate = value
        End Set
    End Property

    ''' <summary>
    ''' Credit account of generated system entries; for WG_PaymentsFromAccDoc StorePaymentsDoc fills
    ''' it from SettlementAccount when it is blank.
    ''' </summary>
    Private _CorrSyntAcc As String = ""
    Public Property CorrSyntAcc() As String
        Get
            Return _CorrSyntAcc
        End Get
        Set(ByVal value As String)
            _CorrSyntAcc = value
        End Set
    End Property

    ''' <summary>
    ''' Used as the debit account of system entries only when PaymentType is "2" on a payment
    ''' document, and passed as the account of each '971' entry.
    ''' </summary>
    Private _PrePaySyntAcc As String = String.Empty
    Public Property PrePaySyntAcc() As String
        Get
            Return _PrePaySyntAcc
        End Get
        Set(ByVal value As String)
            _PrePaySyntAcc = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as "1" for the two payment types, set in the constructor; "2" together with a
    ''' non-blank PrePaySyntAcc switches the debit side in GenerateSystemEntries.
    ''' </summary>
    Private _PaymentType As String = ""
    Public Property PaymentType() As String
        Get
            Return _PaymentType
        End Get
        Set(value As String)
            _PaymentType = value
        End Set
    End Property

    ''' <summary>
    ''' Grid rows of the document; Load fills it only while it is empty, and every store, delete and
    ''' export step walks it in list order.
    ''' </summary>
    Private _EmplList As List(Of WGConstFeeHoldSpecificationRow)
    Public Property EmplList() As List(Of WGConstFeeHoldSpecificationRow)
        Get
            Return _EmplList
        End Get
        Set(ByVal value As List(Of WGConstFeeHoldSpecificationRow))
            _EmplList = value
        End Set
    End Property

    Private _AbsencesEmplList As List(Of WG_Absences.WGAbsencesSpecificationRow)
    Public Property AbsencesEmplList() As List(Of WG_Absences.WGAbsencesSpecificationRow)
        Get
            Return _AbsencesEmplList
        End Get
        Set(value As List(Of WG_Absences.WGAbsencesSpecificationRow))
            _AbsencesEmplList = value
        End Set
    End Property

    ''' <summary>
    ''' Employees whose salary must be recalculated; rebuilt by InnerDelete, Store and
    ''' StorePaymentsDoc and appended to by ProcessPaymentsForDelete.
    ''' </summary>
    Private _EmplCalcSalaryList As List(Of WGEngine.WGCalcSalaryRow)
    Public Property EmplCalcSalaryList() As List(Of WGEngine.WGCalcSalaryRow)
        Get
            Return _EmplCalcSalaryList
        End Get
        Set(ByVal value As List(Of WGEngine.WGCalcSalaryRow))
            _EmplCalcSalaryList = value
        End Set
    End Property

    ''' <summary>
    ''' Looked up in the bank account cache to supply CorrSyntAcc for WG_PaymentsFromAccDoc when no
    ''' correspondent account was given.
    ''' </summary>
    Public SettlementAccount As String = ""

    ''' <summary>
    ''' -1 means the whole document is being edited; any other value names the one employee whose
    ''' row Store and InnerDelete handle alone, and it suppresses the per-employee entry checks and
    ''' the bulk recalculation.
    ''' </summary>
    Private _EditedEmplID As Integer = -1
    Public Property EditedEmplID() As Integer
        Get
            Return _EditedEmplID
        End Get
        Set(ByVal value As Integer)
            _EditedEmplID = value
        End Set
    End Property

    ''' <summary>
    ''' When True, Store checks that every listed employee is working on the document date before a
    ''' new or draft document is posted.
    ''' </summary>
    Private _CheckEmployeeDateOnDateOff As Boolean = True
    Public Property CheckEmployeeDateOnDateOff() As Boolean
        Get
            Return _CheckEmployeeDateOnDateOff
        End Get
        Set(ByVal value As Boolean)
            _CheckEmployeeDateOnDateOff = value
        End Set
    End Property

    Public Sub New(ByVal BOS As BusinessObjectsServer)
        ' Guid.Empty produces a new, unloaded document.
        Me.New(BOS, System.Guid.Empty)
    End Sub

    Public Sub New(ByVal bos As BusinessObjectsServer, ByVal isn As Guid)
        MyBase.New(bos, True, "")

        ' The list must exist before Load, because Load only fills it when its count is zero.
        EmplList = New List(Of WGConstFeeHoldSpecificationRow)

        ' Payment documents default to payment type "1"; Load may overwrite it afterwards.
        If DocType.Inlist(DocumentType.WG_PaymentDoc, DocumentType.WG_PaymentsFromAccDoc) Then
            PaymentType = "1"
        End If

        If isn <> Guid.Empty Then
            Load(isn)
        End If

        ' Called after Load so that the new/draft/deleted state is computed from the loaded
        ' document rather than from a blank one.
        ReloadCaches()
    End Sub

    ''' <summary>
    ''' Перезагружает кэши, если необходимо.
    ''' </summary>
    Protected Sub ReloadCaches()
        ' The flag is stored because Store and the row validators read it later. For new, draft or
        ' deleted documents the caches are not reloaded here, and validators receive True for
        ' CheckDBCacheRelevance; only stored, posted documents refresh the employee and department
        ' caches at this point.
        StateNewOrDraftOrDeleted = (Not StoredInDb OrElse IsDraftOrDeleted)
        CheckDBCacheRelevance = StateNewOrDraftOrDeleted

        If CheckDBCacheRelevance Then
            Return
        End If

        BOS.Cache.Employees().ReloadIfNecessary()
        BOS.Cache.CodeCaptionCache("DEPARTMENTS").ReloadIfNecessary()
    End Sub

    Protected Overrides Sub FillBody(ByVal bodyWriter As Core.DocumentBodyWriter)
        ' Besides the common fields, only Department and FeeHoldCode travel in the body, and
        ' ParseBody reads back the same two keys.
        CommonFillBody(bodyWriter)

        With bodyWriter
            .WriteString("Department", Me.Department)
            .WriteString("FeeHoldCode", Me.FeeHoldCode)
        End With
    End Sub

    Protected Overrides Sub ParseBody(ByVal bodyReader As Core.DocumentBodyReader)
        CommonParseBody(bodyReader)

        With bodyReader
            Me.FeeHoldCode = .GetString("FeeHoldCode")
            Me.Department = .GetString("Department")
        End With
    End Sub


    ''' <summary>
    ''' Totals SummaR, not Summa; for example rows of 100 and 250.50 give 350.50, which Store
    ''' assigns to Summ. An empty list gives 0.
    ''' </summary>
    Private Function CalcEmplListSumm() As Decimal
        Dim summa As Decimal = 0
        For Each row As WGConstFeeHoldSpecificationRow In EmplList
            summa += row.SummaR
        Next
        Return summa
    End Function

    ''' <summary>
    ''' Removes one employee's data from a stored document without deleting the document itself.
    ''' </summary>
    Public Sub DeleteOneRecord(ByVal emplID As Integer)
        InnerDelete(False, emplID)
    End Sub

    Public Overrides Sub Delete(Optional ByVal isFullDelete As Boolean = False)
        InnerDelete(isFullDelete)
    End Sub

    ''' <summary>
    ''' emplID -1 works on the whole document and any other value on one employee. isDeleteDocument
    ''' False keeps the document record and only drops its transactions, which Store uses when a
    ''' posted document is turned back into a draft.
    ''' </summary>
    Private Sub InnerDelete(ByVal isFullDelete As Boolean, Optional ByVal emplID As Integer = -1, Optional ByVal isDeleteDocument As Boolean = True)
        ' Runs first, so a closed period or existing entries stop the delete before anything is
        ' removed.
        ValidateDelete(emplID)

        EmplCalcSalaryList = New List(Of WGEngine.WGCalcSalaryRow)
        ' Only the given employee is recalculated; Department is left blank because only the ID is
        ' known here.
        If emplID <> -1 Then
            Dim row As New WGEngine.WGCalcSalaryRow
            row.EmplID = emplID
            row.Department = ""
            EmplCalcSalaryList.Add(row)
        Else
            Dim fEMPLID As Integer
            ' The employee IDs are read from the stored row list rather than from EmplList, and
            ' this has to happen before DeleteWGDocsList removes those rows.
            Using cmd As New SqlCommand
                With cmd
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_LoadWGDocsList"
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = Me.ISN
                    Using reader As SqlDataReader = .ExecuteReader()
                        With reader
                            fEMPLID = .GetOrdinal("fEMPLID")
                            Do While .Read()
                                Dim row As New WGEngine.WGCalcSalaryRow
                                row.EmplID = .GetInt32(fEMPLID)
                                row.Department = ""
                                EmplCalcSalaryList.Add(row)
                            Loop
                        End With
                    End Using
                End With
            End Using

        End If

        DeleteWGDocsList(emplID)
        ' Payment documents also reverse their effect on '951' rows through
        ' ProcessPaymentsForDelete.
        If DocType.Inlist(DocumentType.WG_PaymentDoc, DocumentType.WG_PaymentsFromAccDoc) Then
            ProcessPaymentsForDelete(emplID)
        End If

        ' Whole-document deletes go through the base class unless the caller asked to keep the
        ' document; single-employee deletes only remove that employee's transactions.
        If emplID = -1 Then
            If isDeleteDocument Then
                MyBase.Delete(isFullDelete)
            Else
                WGEngine.DeleteTrans(-1)
            End If
        Else
            WGEngine.DeleteTrans(emplID)
        End If

        ' Recalculation is skipped in single-record edit mode, where Store recalculates the edited
        ' employee itself, and for payment documents.
        If EditedEmplID = -1 AndAlso BOS.Params.WgCalcSalaryAtOnce AndAlso Not DocType.Inlist(DocumentType.WG_PaymentDoc, DocumentType.WG_PaymentsFromAccDoc) Then
            WGEngine.CalcSalary(EmplCalcSalaryList)
        End If
    End Sub

    ''' <summary>
    ''' Drafts and deleted documents skip the date and entry checks, but the working period of
    ''' DocDate is checked in every case.
    ''' </summary>
    Private Sub ValidateDelete(ByVal emplID As Integer)
        Dim docTypeStr As String = DecodeDocType(DocType, False)

        If Not IsDraftOrDeleted Then
            ' Ordinary documents check DocDate against the calculation date and, outside
            ' single-record edit mode, each affected employee's entries. Payment documents check
            ' CalcDate instead.
            If Not DocType.Inlist(DocumentType.WG_PaymentDoc, DocumentType.WG_PaymentsFromAccDoc) Then
                BOS.CS.CheckWGCalcDate(DocDate, docTypeStr, False, True, "Date")

                If EditedEmplID = -1 Then
                    If emplID = -1 Then
                        For Each row As WGConstFeeHoldSpecificationRow In EmplList
                            BOS.CS.CheckEntriesSingle(row.EmplID, False, Guid.Empty)
                        Next
                    Else
                        BOS.CS.CheckEntriesSingle(emplID, False, Guid.Empty)
                    End If
                End If
            Else
                BOS.CS.CheckWGCalcDate(CalcDate, docTypeStr, False, True, "CalcDate")
                BOS.CS.CheckWorkingPeriod(CalcDate, True, "CalcDate")
            End If
        End If

        BOS.CS.CheckWorkingPeriod(DocDate, True, "Date")
    End Sub

    ''' <summary>
    ''' Gives back to each employee's '951' row of the CalcDate month the amount this document
    ''' recorded under '971', then drops '951' rows that end at zero. Example: a '971' row of 600
    ''' for this ISN and a '951' row of 400 leave the '951' row at 1000.
    ''' </summary>
    Private Sub ProcessPaymentsForDelete(Optional ByVal emplId As Integer = -1)
        Dim paymentList As New List(Of WGConstFeeHoldSpecificationRow)

        If emplId = -1 Then
            ' The whole-document case uses EmplList itself, so the rows are shared rather than
            ' copied.
            paymentList = EmplList
        Else
            For Each rowItem As WGConstFeeHoldSpecificationRow In EmplList
                If rowItem.EmplID = emplId Then
                    paymentList.Add(rowItem)
                    ' Only the first row for the employee is reversed.
                    Exit For
                End If
            Next
        End If

        ' Cleared first so that WGMakeTransactions below only posts the '951' rows added in this
        ' loop.
        WGEngine.WGEntriesRowsList.Clear()
        ' Entries are keyed by the first day of the month; a CalcDate on the 17th becomes the 1st
        ' of that month.
        Dim calcDateMonth As Date = DateSerial(Year(Me.CalcDate), Month(Me.CalcDate), 1)

        For Each row As WGConstFeeHoldSpecificationRow In paymentList
            Dim fHold951Summ As Decimal = 0
            Dim wgCalcSalaryRow As New WGEngine.WGCalcSalaryRow
            wgCalcSalaryRow.EmplID = row.EmplID
            wgCalcSalaryRow.Department = row.Department
            Me.EmplCalcSalaryList.Add(wgCalcSalaryRow)

            Using cmd As New SqlCommand
                With cmd
                    .Connection = Me.BOS.Connection
                    .CommandText = " SELECT fSUMMR " & _
                                    " FROM WENTRIES " & _
                                    " WHERE fEMPLID = @EmplID AND fDATE = @Date " & _
                                    "   AND fFEEHOLD = '971' " & _
                                    "   AND fOPISN = @ISN "
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = Me.ISN
                    .Parameters.Add("@EmplID", SqlDbType.Int).Value = row.EmplID
                    .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = calcDateMonth

                    ' CDec of Nothing is 0, so a missing '971' row adds nothing.
                    fHold951Summ = CDec(.ExecuteScalar())

                    ' The same command is reused, so the old parameters must be cleared before the
                    ' second query declares its own.
                    .Parameters.Clear()
                    .CommandText = " SELECT fFEEHOLD " & _
                                   " FROM WENTRIES " & _
                                   " WHERE fEMPLID = @EmplID AND fDATE = @Date " & _
                                   "   AND fFEEHOLD = '951'"
                    .Parameters.Add("@EmplID", SqlDbType.Int).Value = row.EmplID
                    .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = calcDateMonth

                    ' The query returns the code itself when a '951' row exists and Nothing
                    ' otherwise; CInt(Nothing) is 0, which sends control to AddWGEntriesRow.
                    If CInt(.ExecuteScalar()) > 0 Then
                        .CommandText = " UPDATE WENTRIES " & _
                            " SET fSUMM = fSUMM + @Summ, fSUMMR = fSUMMR + @Summ  " & _
                            " WHERE fEMPLID = @EmplID AND fDATE = @Date " & _
                            "   AND fFEEHOLD = '951'"
                        .Parameters.Add("@Summ", SqlDbType.Money).Value = fHold951Summ
                        .ExecuteNonQuery()
                    Else
                        ' With no '951' row left for the month, a new one is created with the
                        ' reversed amount and without a document ISN.
                        Me.WGEngine.AddWGEntriesRow(CalcDate, row.EmplID, "951", row.Days, row.Hours, fHold951Summ, fHold951Summ, Nothing, Nothing, -1, "", "", False, Guid.Empty, row.Department, "", 0)
                    End If
                End With
            End Using
        Next

        Using cmd As New SqlCommand
            With cmd
                .Connection = Me.BOS.Connection
                ' This DELETE has no employee filter, so it removes zero-sum '951' rows of every
                ' employee for that month, not only those of this document.
                .CommandText = " DELETE FROM WENTRIES " & _
                                " WHERE fFEEHOLD = '951' " & _
                                " AND fSUMMR = 0 AND fDATE = @Date "

                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = calcDateMonth
                .ExecuteNonQuery()
            End With
        End Using

        Me.WGEngine.WGMakeTransactions()
        WGEngine.WGEntriesRowsList.Clear()
    End Sub

    ''' <summary>
    ''' -1 removes every stored row of the document; any other value removes only that employee's
    ''' row. The document ISN is passed in both cases.
    ''' </summary>
    Protected Sub DeleteWGDocsList(Optional ByVal emplID As Integer = -1)
        Using cmd As New SqlCommand
            With cmd
                .Connection = BOS.Connection()
                .CommandType = CommandType.StoredProcedure
                If emplID <> -1 Then
                    .CommandText = "asp_deleteOneRowFromWGDocsList"
                    .Parameters.Add("@EmplID", SqlDbType.Int).Value = emplID
                Else
                    .CommandText = "asp_deleteWGDocsList"
                End If
                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = Me.ISN
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Rows are added only when EmplList is empty, so a second Load on the same object neither
    ''' duplicates nor refreshes them.
    ''' </summary>
    Public Overrides Sub Load(ByVal isn As System.Guid)
        MyBase.Load(isn)

        If EmplList.Count = 0 Then
            Dim spec As WGConstFeeHoldSpecificationRow
            Using cmd As New SqlCommand
                With cmd
                    .Connection = BOS.Connection()
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_LoadWGDocsList"
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = isn
                    Using r As SqlDataReader = .ExecuteReader()
                        With r
                            Dim idxEmplID As Integer = .GetOrdinal("fEMPLID")
                            Dim idxEmplName As Integer = .GetOrdinal("fEMPLNAME")
                            Dim idxEmplCode As Integer = .GetOrdinal("fEMPLCODE")
                            Dim idx_Department As Integer = .GetOrdinal("fDEPARTMENT")
                            Dim idx_Days As Integer = .GetOrdinal("fDAYS")
                            Dim idx_Hours As Integer = .GetOrdinal("fHOURS")
                            Dim idx_Summa As Integer = .GetOrdinal("fSUMMR")
                            Dim idx_SummaAnaliz As Integer = .GetOrdinal("fSUMM")
                            Dim idx_RowNum As Integer = .GetOrdinal("fROWNUM")
                            While .Read
                                ' Passing Me gives each row access to the document, which its
                                ' validators reach through PO.
                                spec = New WGConstFeeHoldSpecificationRow(Me)
                                ' fROWNUM is read as a 16-bit value, matching the SmallInt that
                                ' Store writes.
                                spec.RowNum = .GetInt16(idx_RowNum)
                                spec.EmplID = .GetInt32(idxEmplID)
                                spec.EmplName = .GetString(idxEmplName)
                                spec.Department = .GetString(idx_Department)
                                spec.Days = .GetDecimal(idx_Days)
                                spec.Hours = .GetDecimal(idx_Hours)
                                spec.SummaR = .GetDecimal(idx_Summa)
                                spec.Summa = .GetDecimal(idx_SummaAnaliz)
                                spec.EmplCode = .GetString(idxEmplCode)
                                EmplList.Add(spec)
                            End While
                        End With
                    End Using
                End With
            End Using
        End If
    End Sub

    ''' <summary>
    ''' The branches depend on three facts: whether the document is already in the database, whether
    ''' it is currently a draft or deleted, and whether this request makes a draft. The main path
    ''' handles new or draft documents being posted, posted documents being turned into drafts, and,
    ''' near the end, single-employee edits of stored documents.
    ''' </summary>
    Public Overrides Sub Store(ByVal sr As StoreRequest)

        ' A draft may have no rows, but posting requires at least one.
        If Not sr.MakeDraft AndAlso EmplList.Count = 0 Then
            Throw New ASException(String.Format(Core.Resources.NamedListIsEpmty, Resources.Resources.WgRepEmployList), "EmplList")
        End If

        RemoveIllegalChars()

        ' For new, draft or deleted documents the grid codes are authoritative, so each EmplID is
        ' resolved from EmplCode again, except in single-record edit mode.
        If StateNewOrDraftOrDeleted AndAlso Not BOS.ConvertMode Then
            BOS.Cache.Employees().ReloadIfNecessary()
            If EditedEmplID = -1 Then
                For Each item As WGConstFeeHoldSpecificationRow In EmplList
                    With item
                        .EmplID = GetEmployeeIdFromCode(BOS, item.EmplCode, Nothing, False)
                    End With
                Next
            End If
        End If

        Summ = CalcEmplListSumm()

        ' Checks run only on a real state change: posting a new, draft or deleted document, or
        ' turning a stored posted document into a draft. Conversion mode skips them all.
        If Not BOS.ConvertMode AndAlso ((Not sr.MakeDraft AndAlso (Not StoredInDb OrElse IsDraftOrDeleted)) OrElse (sr.MakeDraft AndAlso (Not IsDraftOrDeleted AndAlso StoredInDb))) Then
            Dim docTypeStr As String = DecodeDocType(Me.DocType, False)

            If Not DocType.Inlist(DocumentType.WG_PaymentDoc, DocumentType.WG_PaymentsFromAccDoc) Then
                BOS.CS.CheckWGCalcDate(DocDate, docTypeStr, False, True, "Date")
                If EditedEmplID = -1 Then
                    For Each item As WGConstFeeHoldSpecificationRow In Me.EmplList
                        BOS.CS.CheckEntriesSingle(item.EmplID, False, Guid.Empty)
                    Next
                End If
            Else
                ' Payment documents validate DocDate with a different flag than ordinary
                ' documents, and also validate the paid month, its working period and the payment
                ' type.
                BOS.CS.CheckWGCalcDate(DocDate, docTypeStr, True, True, "Date")
                BOS.CS.CheckWGCalcDate(CalcDate, docTypeStr, False, True, "CalcDate")
                BOS.CS.CheckWorkingPeriod(CalcDate, True, "CalcDate")
                BOS.CS.CheckPaymentType(PaymentType)
            End If

            BOS.CS.CheckWorkingPeriod(DocDate, True, "Date")

            If TransDate IsNot Nothing AndAlso TransDate < DocDate Then
                Throw New ASException(Resources.Resources.PayOrdValidateDateTrans, "TransDate")
            End If

            ' Row validation needs a fresh department cache, because row validators receive
            ' CheckDBCacheRelevance, which is True in this state.
            If StateNewOrDraftOrDeleted Then
                BOS.Cache.CodeCaptionCache("DEPARTMENTS").ReloadIfNecessary()
                DocumentGridRow.ValidateList(EmplList, Nothing, False)
            End If

            If Not String.IsNullOrWhiteSpace(FeeHoldCode) Then
                Dim feeHold As WFeesHoldsRow
                feeHold = BOS.CS.GetFeeHoldProperties(FeeHoldCode, False)

                ' An unknown code is detected by an empty Code on the returned row rather than by
                ' a Nothing result.
                If String.IsNullOrWhiteSpace(feeHold.Code) Then
                    Throw New ASException(String.Format(Resources.Resources.WgNoSuchFeeHoldCode, FeeHoldCode.Trim()), "FeeHoldCode")
                End If

                If Not String.IsNullOrWhiteSpace(feeHold.TabCode) Then
                    Dim tabelYear As Short
                    tabelYear = BOS.CS.GetTabelYear(feeHold.TabCode)
                    BOS.CS.CheckTabelYear(feeHold.TabCode, tabelYear, True, "FeeHoldCode")
                End If
            End If
        End If

        ' Runs for documents never stored and for drafts being posted; a draft being stored again
        ' as a draft skips it.
        If Not BOS.ConvertMode AndAlso (Not StoredInDb OrElse (IsDraft AndAlso Not sr.MakeDraft)) Then
            Dim bUseHRSystem As Boolean = BOS.Params().WgUseHRSystem
            If bUseHRSystem Then
                For Each fee As WGConstFeeHoldSpecificationRow In EmplList
                    ' With the HR system on, each employee must appear in an order valid on
                    ' DocDate; the first one missing stops the store.
                    If Not BOS.CS().HasEmployeeInOrderByDate(fee.EmplID, DocDate) Then
                        Throw New ASException(String.Format(Resources.Resources.InOrderNotExist, fee.EmplCode), "EmplList")
                    End If
                Next
            End If
            If CheckEmployeeDateOnDateOff Then
                Dim LoadedEmplList As List(Of WGConstFeeHoldSpecificationRow)
                If bUseHRSystem Then
                    LoadedEmplList = BOS.CS.CheckEmplIsWork(DocDate, EmplList)
                Else
                    LoadedEmplList = BOS.CS.CheckDateOnDateOff(EmplList)
                End If

                ' The check returns the employees who passed, so a shorter list means at least one
                ' listed employee is not working.
                If EmplList.Count <> LoadedEmplList.Count Then
                    Throw New ASException(Resources.Resources.ConfirmConstFeeHoldPaymentAbsentOp, "EmplList")
                End If
            End If
        End If

        ' Only payment documents regenerate system entries, and only when the request asks for it
        ' and ValidateOnRegenerateSystemEntries allows it; the new list replaces the old one.
        If DocType.Inlist(DocumentType.WG_PaymentDoc, DocumentType.WG_PaymentsFromAccDoc) AndAlso sr.RegenerateEntries Then
            If ValidateOnRegenerateSystemEntries(sr) Then
                Dim lst As List(Of EntriesEngine.EntriesRow) = GenerateSystemEntries()
                SetNewEntryList()

                For Each entry As EntriesEngine.EntriesRow In lst
                    AddNewEntry(entry)
                Next
            End If
        End If

        ' When ProcessStoreMode returns True, Store ends here, before any payroll rows are touched
        ' and without calling MyBase.Store.
        If ProcessStoreMode(sr) Then
            Return
        End If

        If StoredInDb Then
            If Not IsDraftOrDeleted Then
                If sr.MakeDraft Then
                    ' Turning a posted document into a draft removes its payroll rows and
                    ' transactions but keeps the document record.
                    InnerDelete(False, , False)
                End If
            Else
                ' A stored draft's row list is dropped so that the loop below can write it again
                ' from EmplList.
                DeleteWGDocsList()
            End If
        End If

        ' Posting path: duplicates are rejected first, then each row becomes a payroll entry tied
        ' to this ISN and dated DocDate, or, for payment documents, StorePaymentsDoc writes the
        ' '971' and '951' rows.
        If Not sr.MakeDraft AndAlso (IsDraftOrDeleted OrElse Not StoredInDb) Then
            ValidateRepeatedRows()

            If EmplList.Count <> 0 AndAlso Not BOS.ConvertMode Then
                If Not Me.DocType.Inlist(DocumentType.WG_PaymentDoc, DocumentType.WG_PaymentsFromAccDoc) Then
                    EmplCalcSalaryList = New List(Of WGEngine.WGCalcSalaryRow)

                    For Each constFeeHoldRow As WGConstFeeHoldSpecificationRow In EmplList
                        Dim wgCalcSalaryRow As New WGEngine.WGCalcSalaryRow
                        wgCalcSalaryRow.EmplID = constFeeHoldRow.EmplID
                        wgCalcSalaryRow.Department = constFeeHoldRow.Department
                        EmplCalcSalaryList.Add(wgCalcSalaryRow)

                        WGEngine.AddWGEntriesRow(DocDate, constFeeHoldRow.EmplID, Me.FeeHoldCode, constFeeHoldRow.Days, constFeeHoldRow.Hours, constFeeHoldRow.SummaR, constFeeHoldRow.Summa, Nothing, Nothing, -1, "", "", False, ISN, constFeeHoldRow.Department, "", 0)
                    Next
                Else
                    StorePaymentsDoc()
                End If
            End If
        End If

        ' Drafts of payment documents show the current net salary in Summa without writing any
        ' entries.
        If DocType.Inlist(DocumentType.WG_PaymentDoc, DocumentType.WG_PaymentsFromAccDoc) AndAlso sr.MakeDraft Then
            For Each rowItem As WGConstFeeHoldSpecificationRow In EmplList
                rowItem.Summa = BOS.CS.GetNetSalary(rowItem.EmplID)
            Next
        End If

        If Not StoredInDb OrElse IsDraftOrDeleted OrElse sr.MakeDraft Then
            ' A single-row document records its employee in EmplIDRespIn; any other count,
            ' including zero, stores -1.
            If EmplList.Count = 1 Then
                EmplIDRespIn = EmplList.Item(0).EmplID
            Else
                EmplIDRespIn = -1
            End If

            Dim i As Short = 0

            ' Rows are renumbered from zero in list order, so three rows are stored as 0, 1 and 2
            ' whatever RowNum they had when loaded.
            For Each spec As WGConstFeeHoldSpecificationRow In EmplList
                Using cmd As New SqlCommand
                    With cmd
                        .Connection = BOS.Connection()
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "asp_addWGDocsList"
                        .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = Me.ISN
                        .Parameters.Add("@RowNum", SqlDbType.SmallInt).Value = i
                        .Parameters.Add("@EmplID", SqlDbType.Int).Value = spec.EmplID
                        .Parameters.Add("@Department", SqlDbType.NChar, 3).Value = spec.Department
                        .Parameters.Add("@Days", SqlDbType.SmallMoney).Value = spec.Days
                        .Parameters.Add("@Hours", SqlDbType.Money).Value = spec.Hours
                        .Parameters.Add("@Summa", SqlDbType.Money).Value = spec.Summa
                        .Parameters.Add("@SummaR", SqlDbType.Money).Value = spec.SummaR
                        i += CShort(1)
                        .ExecuteNonQuery()
                    End With
                End Using
            Next
        End If

        ' Entries queued above are turned into transactions only when a document is being posted,
        ' and the bulk recalculation follows only for ordinary documents with immediate
        ' calculation switched on.
        If Not sr.MakeDraft AndAlso (IsDraftOrDeleted OrElse Not StoredInDb) AndAlso Not BOS.ConvertMode Then
            WGEngine.WGMakeTransactions()
            If BOS.Params().WgCalcSalaryAtOnce AndAlso Not DocType.Inlist(DocumentType.WG_PaymentDoc, DocumentType.WG_PaymentsFromAccDoc) Then
                WGEngine.CalcSalary(EmplCalcSalaryList)
            End If
        End If

        If StoredInDb Then
            BOS.CS.CheckWorkingPeriod(Me.DocDate, True, "Date")

            ' Если документ редактировался по одной записи
            If EditedEmplID <> -1 Then
                ValidateRepeatedRows()

                If ProcessStoreMode(sr) Then
                    Return
                End If

                ' The employee's old entries, row and transactions are removed, but the document
                ' record is kept.
                InnerDelete(False, EditedEmplID, False)

                If EmplList.Count <> 0 AndAlso Not BOS.ConvertMode Then
                    For Each spec As WGConstFeeHoldSpecificationRow In EmplList
                        If spec.EmplID = EditedEmplID Then
                            ' The replacement row keeps its loaded RowNum instead of being
                            ' renumbered, so the other rows keep their positions.
                            WGEngine.AddWGEntriesRow(DocDate, EditedEmplID, Me.FeeHoldCode, spec.Days, spec.Hours, spec.SummaR, spec.Summa, Nothing, Nothing, -1, "", "", False, ISN, spec.Department, "", 0)

                            Using cmd As New SqlCommand
                                With cmd
                                    .Connection = BOS.Connection()
                                    .CommandType = CommandType.StoredProcedure
                                    .CommandText = "asp_addWGDocsList"
                                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = Me.ISN
                                    .Parameters.Add("@RowNum", SqlDbType.SmallInt).Value = spec.RowNum
                                    .Parameters.Add("@EmplID", SqlDbType.Int).Value = spec.EmplID
                                    .Parameters.Add("@Department", SqlDbType.NChar, 3).Value = spec.Department
                                    .Parameters.Add("@Days", SqlDbType.SmallMoney).Value = spec.Days
                                    .Parameters.Add("@Hours", SqlDbType.Money).Value = spec.Hours
                                    .Parameters.Add("@Summa", SqlDbType.Money).Value = spec.Summa
                                    .Parameters.Add("@SummaR", SqlDbType.Money).Value = spec.SummaR
                                    .ExecuteNonQuery()
                                    ' Only the first row matching the edited employee is written.
                                    Exit For
                                End With
                            End Using
                        End If
                    Next
                End If

                If Not BOS.ConvertMode Then
                    WGEngine.WGMakeTransactions()
                    If BOS.Params.WgCalcSalaryAtOnce Then
                        ' Transactions are made a second time because the single-employee
                        ' recalculation can add entries of its own.
                        WGEngine.CalcSalaryForOneEmployee(EditedEmplID, True, True)
                        WGEngine.WGMakeTransactions()
                    End If
                End If
            End If
        End If
        MyBase.Store(sr)
    End Sub

    ''' <summary>
    ''' For each row, Summa is overwritten with the employee's net salary and SummaR is the amount
    ''' being paid. The '971' entry records the payment, and the month's '951' row holds what is
    ''' still unpaid. Example: net 1000 with 600 paid sets '951' to 400; a net of 0 adds a '951' row
    ''' of -600; equal amounts delete the '951' row.
    ''' </summary>
    Private Sub StorePaymentsDoc()
        EmplCalcSalaryList = New List(Of WGEngine.WGCalcSalaryRow)
        WGEngine.WGEntriesRowsList.Clear()

        Dim wgCalcSalaryRow As WGEngine.WGCalcSalaryRow
        ' The month comes from the current calculation date in the parameters, not from CalcDate,
        ' and .Value requires that parameter to be set.
        Dim wgCalcDate As Date = Me.BOS.Params.WgCalcDate.Value
        Dim calcDateMonth As Date = DateSerial(Year(wgCalcDate), Month(wgCalcDate), 1)
        Dim incomTypeCount As Integer = 0
        Dim prePayAcc As String = String.Empty

        For Each row As WGConstFeeHoldSpecificationRow In EmplList
            row.Summa = BOS.CS.GetNetSalary(row.EmplID)
            wgCalcSalaryRow = New WGEngine.WGCalcSalaryRow
            wgCalcSalaryRow.EmplID = row.EmplID
            wgCalcSalaryRow.Department = row.Department
            Me.EmplCalcSalaryList.Add(wgCalcSalaryRow)

            ' Only partial payments are checked. When more than one income type is found among the
            ' month's fee rows, or rows with the listed fee codes, the payment must cover the
            ' whole amount.
            If row.Summa <> row.SummaR AndAlso row.Summa <> 0 Then
                incomTypeCount = 0
                Using cmd As New SqlCommand
                    With cmd
                        .Connection = Me.BOS.Connection
                        .CommandText = "SELECT fFHINCOMETYPE" & _
                                       " FROM WENTRIES" & _
                                       " WHERE fEMPLID = @EmplID AND fDATE = @Date " & _
                                       "      AND (" & _
                                       "fFHTYPE = '" & CInt(FeeHoldType.sFees) & "' OR " & QuataVik.Core.StringExtension.CreateListCondition("+ 920 921 922 924", "fFEEHOLD", " ", False) & ") " & _
                                       "GROUP BY fFHINCOMETYPE "

                        .Parameters.Add("@EmplID", SqlDbType.Int).Value = row.EmplID
                        .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = calcDateMonth

                        Using reader As SqlDataReader = .ExecuteReader
                            Do While reader.Read()
                                incomTypeCount += 1
                            Loop
                        End Using
                    End With
                End Using

                If incomTypeCount > 1 Then
                    Throw New ASException(String.Format(Resources.Resources.PartialPaymentNotPermitted, row.EmplCode))
                End If
            End If

            ' Once CorrSyntAcc is filled on the first row it stays non-blank, so the bank lookup
            ' runs at most until it succeeds.
            If DocType = DocumentType.WG_PaymentsFromAccDoc AndAlso String.IsNullOrWhiteSpace(CorrSyntAcc) Then
                Dim accInBank As AccountInBanksRow = BOS.Cache.AccountInBanks.GetAccountInBankBySettlementAccount(SettlementAccount, BOS.NCC)

                If accInBank IsNot Nothing Then
                    CorrSyntAcc = accInBank.SyntAcc
                End If
            End If

            If DocType = DocumentType.WG_PaymentsFromAccDoc OrElse DocType = DocumentType.WG_PaymentDoc Then
                If Not String.IsNullOrWhiteSpace(Me.PrePaySyntAcc) Then
                    prePayAcc = Me.PrePaySyntAcc
                End If
            End If

            ' The '971' entry carries this document's ISN, which is how ProcessPaymentsForDelete
            ' later finds it.
            WGEngine.AddWGEntriesRow(DocDate, row.EmplID, "971", row.Days, row.Hours, row.SummaR, row.Summa, calcDateMonth, Nothing, -1, prePayAcc, Me.CorrSyntAcc, False, ISN, row.Department, "", 0)

            If row.Summa <> row.SummaR Then
                If row.Summa = 0 Then
                    ' Created without a document ISN, so it is not removed together with this
                    ' document's own entries.
                    WGEngine.AddWGEntriesRow(wgCalcDate, row.EmplID, "951", row.Days, row.Hours, -row.SummaR, -row.SummaR, Nothing, Nothing, -1, "", "", False, Guid.Empty, row.Department, "", 0)

                Else
                    Using cmd As New SqlCommand
                        With cmd
                            .Connection = BOS.Connection
                            ' This sets the '951' amount outright rather than adding to it, unlike
                            ' ProcessPaymentsForDelete.
                            .CommandText = " UPDATE WENTRIES " & _
                                            " SET fSUMM = @Summ, fSUMMR = @Summ " & _
                                            " WHERE fEMPLID = @EmplID AND fDATE = @Date " & _
                                            "   AND fFEEHOLD = '951'"
                            .Parameters.Add("@EmplID", SqlDbType.Int).Value = row.EmplID
                            .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = calcDateMonth
                            .Parameters.Add("@Summ", SqlDbType.Money).Value = row.Summa - row.SummaR
                            .ExecuteNonQuery()
                        End With
                    End Using
                End If
            Else
                Using cmd As New SqlCommand
                    With cmd
                        .Connection = BOS.Connection
                        .CommandText = " DELETE FROM WENTRIES " & _
                                        " WHERE fEMPLID = @EmplID AND fDATE = @Date " & _
                                        "   AND fFEEHOLD = '951'"
                        .Parameters.Add("@EmplID", SqlDbType.Int).Value = row.EmplID
                        .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = calcDateMonth
                        .ExecuteNonQuery()
                    End With
                End Using

            End If
        Next
    End Sub

    ''' <summary>
    ''' Copying is refused for every instance of this document type.
    ''' </summary>
    Friend Overrides Function Clone() As Document
        Throw New ASException(Resources.Resources.NotExistCopyForWGDocs)
    End Function

    ''' <summary>
    ''' Exports as a single exchange object holding the header and all rows.
    ''' </summary>
    Public Overrides Function PrepareToExport() As Core.Exchange.ExchangeBase()
        Dim WGConstFeeHoldInner As New Exchange.WGConstFeeHold()
        Me.CopyDocForExport(WGConstFeeHoldInner)
        Return New Core.Exchange.ExchangeBase() {WGConstFeeHoldInner}
    End Function

    Protected Sub CopyDocForExport(ByVal FeeHoldDocInner As QuataVik.Accountant.BusinessObjects.Exchange.WGConstFeeHold)
        With FeeHoldDocInner
            .DocumentNumber = Me.DocNum
            .DocumentDate = Me.DocDate
            .Comment = Me.Comment
            .Department = Me.Department
            .FeeHoldCode = Me.FeeHoldCode

            .AnalyticGroup1 = Me.AnalyticGroup1
            .AnalyticGroup2 = Me.AnalyticGroup2

            .Specification = New List(Of Exchange.WGConstFeeHoldSpecificationRow)
            Dim specInner As Exchange.WGConstFeeHoldSpecificationRow
            Dim empl As EmployeesCacheRow

            For Each spec As WGConstFeeHoldSpecificationRow In Me.EmplList
                specInner = New Exchange.WGConstFeeHoldSpecificationRow()
                specInner.EmployeeCode = spec.EmplCode
                specInner.Department = spec.Department
                ' Name and settlement account are exported only for WG_PaymentsFromAccDoc, and
                ' only when the employee is found in the cache.
                If DocType = DocumentType.WG_PaymentsFromAccDoc Then
                    empl = BOS.Cache.Employees().GetEmployeeByID(spec.EmplID, True)
                    If empl IsNot Nothing Then
                        specInner.EmployeeName = empl.Caption
                        specInner.EmployeeSettlAcc = empl.DepositAcc
                    End If
                End If
                specInner.Days = spec.Days
                specInner.Hours = spec.Hours
                specInner.Amount = spec.Summa
                specInner.AmountR = spec.SummaR

                .Specification.Add(specInner)
            Next

            ' A deleted document is exported with both IsDraft and IsDeleted set, because IsDraft
            ' comes from IsDraftOrDeleted.
            .IsDraft = Me.IsDraftOrDeleted
            .IsDeleted = Me.IsDeleted

        End With
    End Sub

    ''' <summary>
    ''' Compares every pair of rows, so n rows cost about n squared comparisons. In conversion mode
    ''' rows are compared by EmplID and the code is looked up only for the message; otherwise they
    ''' are compared by trimmed EmplCode, so "12" and "12 " count as duplicates. The first duplicate
    ''' found throws.
    ''' </summary>
    Protected Overridable Sub ValidateRepeatedRows()
        If BOS.ConvertMode Then
            Dim emplId As Integer
            Dim emplCode As String

            For Each rowItem As WGConstFeeHoldSpecificationRow In EmplList
                emplId = rowItem.EmplID

                For Each rowItem2 As WGConstFeeHoldSpecificationRow In EmplList
                    If rowItem IsNot rowItem2 AndAlso emplId = rowItem2.EmplID Then
                        emplCode = GetEmployeeCodeFromEmployeeID(BOS, emplId, Nothing)
                        Throw New ASException(String.Format(Resources.Resources.ValidEmplList, emplCode), "EmplList")
                    End If
                Next
            Next
        Else
            Dim emplCode As String

            For Each rowItem As WGConstFeeHoldSpecificationRow In EmplList
                emplCode = rowItem.EmplCode.Trim()

                For Each rowItem2 As WGConstFeeHoldSpecificationRow In EmplList
                    If rowItem IsNot rowItem2 AndAlso emplCode = rowItem2.EmplCode.Trim() Then
                        Throw New ASException(String.Format(Resources.Resources.ValidEmplList, emplCode), "EmplList")
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds one system entry per row unless SettingsHelper.IsPublicSector is set, in which case
    ''' the list stays empty. The debit side is the employee's salary account, or PrePaySyntAcc for
    ''' payment type "2" on payment documents; the credit side is CorrSyntAcc. CompactEntries then
    ''' processes the list before it is returned.
    ''' </summary>
    Public Overrides Function GenerateSystemEntries() As System.Collections.Generic.List(Of EntriesEngine.EntriesRow)
        Dim res As New List(Of EntriesEngine.EntriesRow)
        Dim row As New EntriesEngine.EntriesRow(Me)
        BOS.Cache.Accounts.ReloadIfNecessary()

        Dim empl As EmployeesCacheRow
        Dim analytic1 As String
        Dim analytic2 As String

        Dim corrAcc As AccountsCacheRow = Nothing
        Dim corrAnalytic1 As String = ""
        Dim corrAnalytic2 As String = ""

        If Not String.IsNullOrWhiteSpace(CorrSyntAcc) Then
            corrAcc = BOS.Cache.Accounts.GetAccountByCode(CorrSyntAcc, False)
            ' Analytic groups are copied only when analytics are switched on and the account is
            ' flagged for each group; otherwise they stay empty.
            If corrAcc IsNot Nothing AndAlso ParamAnalyticsCount <> 0 Then
                If corrAcc.Analytic1 Then
                    corrAnalytic1 = AnalyticGroup1
                End If
                If corrAcc.Analytic2 Then
                    corrAnalytic2 = AnalyticGroup2
                End If
            End If
        End If

        Dim DocAcc As AccountsCacheRow

        BOS.Cache.Employees().ReloadIfNecessary()

        For Each detail As WGConstFeeHoldSpecificationRow In EmplList
            empl = BOS.Cache.Employees().GetEmployeeByID(detail.EmplID, False)
            analytic1 = ""
            analytic2 = ""
            DocAcc = Nothing

            If DocType = DocumentType.WG_PaymentDoc OrElse DocType = DocumentType.WG_PaymentsFromAccDoc Then
                ' With payment type "2" the prepayment account replaces the salary account as the
                ' debit account, and the jump skips the salary-account lookup.
                If PaymentType = "2" AndAlso Not String.IsNullOrWhiteSpace(PrePaySyntAcc) Then
                    DocAcc = BOS.Cache.Accounts().GetAccountByCode(PrePaySyntAcc, False)
                    GoTo l_CalcDocAcc
                End If
            End If

            If empl IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(empl.SalaryAcc) Then
                DocAcc = BOS.Cache.Accounts().GetAccountByCode(empl.SalaryAcc, False)
            End If

l_CalcDocAcc:
            If DocAcc IsNot Nothing AndAlso ParamAnalyticsCount <> 0 Then
                If DocAcc.Analytic1 Then
                    analytic1 = AnalyticGroup1
                End If
                If DocAcc.Analytic2 Then
                    analytic2 = AnalyticGroup2
                End If
            End If

            If Not SettingsHelper.IsPublicSector Then
                row = New EntriesEngine.EntriesRow(Me)
                With row
                    If DocType = DocumentType.WG_PaymentDoc OrElse DocType = DocumentType.WG_PaymentsFromAccDoc Then
                        If PaymentType = "2" AndAlso Not String.IsNullOrWhiteSpace(PrePaySyntAcc) Then
                            ' If PrePaySyntAcc is not in the account cache, the debit account is
                            ' written as an empty string instead of falling back to the salary
                            ' account.
                            .SyntAccountCodeDb = If(DocAcc Is Nothing, "", DocAcc.Acc)
                            GoTo l_EndCalcFields
                        End If
                    End If


                    .SyntAccountCodeDb = If(empl Is Nothing, "", empl.SalaryAcc)
l_EndCalcFields:
                    ' The partner code is set when the account is unknown or is flagged Ident;
                    ' otherwise it is cleared. The credit side below follows the same rule.
                    If DocAcc Is Nothing OrElse DocAcc.Ident Then
                        .PartCodeDb = If(empl Is Nothing, "", empl.PartnerCode)
                    Else
                        .PartCodeDb = ""
                    End If

                    .Analytic1CodeDb = analytic1
                    .Analytic2CodeDb = analytic2

                    .CurrCodeDb = BOS.NCC

                    .SyntAccountCodeCr = CorrSyntAcc

                    If corrAcc Is Nothing OrElse corrAcc.Ident Then
                        .PartCodeCr = If(empl Is Nothing, "", empl.PartnerCode)
                    Else
                        .PartCodeCr = ""
                    End If

                    .Analytic1CodeCr = corrAnalytic1
                    .Analytic2CodeCr = corrAnalytic2
                    .CurrCodeCr = BOS.NCC

                    ' Both amounts equal SummaR, the paid or held amount, and both sides use the
                    ' national currency BOS.NCC.
                    .SummNCC = detail.SummaR
                    .SummCurr = .SummNCC
                    .Comment = Comment
                    .Op = "M"
                    .IsSystemGenerated = True
                End With
                res.Add(row)
            End If
        Next

        CompactEntries(res)

        Return res
    End Function

    ''' <summary>
    ''' One grid line of the document. Setters of the validated columns return early when the value
    ''' is unchanged, so a validation bit is reset only on a real change. EmplID, EmplName, Summa
    ''' and RowNum are plain auto-properties without validators.
    ''' </summary>
    Public Class WGConstFeeHoldSpecificationRow
        Inherits DocumentGridRow

        Private _department As String = String.Empty
        <DocumentGridColumnAttribute("Department")> _
        Public Property Department() As String
            Get
                Return _department
            End Get
            Set(ByVal value As String)
                If _department = value Then
                    Return
                End If
                ResetForceValidationBit("Department")
                _department = value
            End Set
        End Property

        Private _emplCode As String = String.Empty
        <DocumentGridColumnAttribute("EmplCode")> _
        Public Property EmplCode() As String
            Get
                Return _emplCode
            End Get
            Set(ByVal value As String)
                If _emplCode = value Then
                    Return
                End If
                ResetForceValidationBit("EmplCode")
                _emplCode = value
            End Set
        End Property

        ''' <summary>
        ''' Not validated here; Store fills it from EmplCode for new or draft documents.
        ''' </summary>
        <DocumentGridColumnAttribute("EmplID")> _
        Public Property EmplID() As Integer

        <DocumentGridColumnAttribute("EmplName")> _
        Public Property EmplName() As String = ""

        Private _days As Decimal = 0
        <DocumentGridColumnAttribute("Days")> _
        Public Property Days() As Decimal
            Get
                Return _days
            End Get
            Set(ByVal value As Decimal)
                If _days = value Then
                    Return
                End If
                ResetForceValidationBit("Days")
                _days = value
            End Set
        End Property

        Private _hours As Decimal = 0
        <DocumentGridColumnAttribute("Hours")> _
        Public Property Hours() As Decimal
            Get
                Return _hours
            End Get
            Set(ByVal value As Decimal)
                If _hours = value Then
                    Return
                End If
                ResetForceValidationBit("Hours")
                _hours = value
            End Set
        End Property

        ''' <summary>
        ''' Holds the net salary for payment documents and is exported as Amount; SummaR is the
        ''' value totalled into Summ.
        ''' </summary>
        <DocumentGridColumnAttribute("Summa")> _
        Public Property Summa() As Decimal

        Private _summaR As Decimal = 0
        <DocumentGridColumnAttribute("SummaR")> _
        Public Property SummaR() As Decimal
            Get
                Return _summaR
            End Get
            Set(ByVal value As Decimal)
                If _summaR = value Then
                    Return
                End If
                ResetForceValidationBit("SummaR")
                _summaR = value
            End Set
        End Property

        ''' <summary>
        ''' Position in the stored row list; Store renumbers it on a full rewrite and keeps it when
        ''' one employee is edited.
        ''' </summary>
        <DocumentGridColumnAttribute("RowNum")> _
        Public Property RowNum() As Short

        Public Sub New(ByVal po As PersistableObject)
            MyBase.New(po)
        End Sub

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' The cache lookup runs only when the empty-string check did not produce a critical error,
        ''' so a blank department reports a single message.
        ''' </summary>
        Private Shared Sub ValidateDepartment(ByVal row As WGConstFeeHoldSpecificationRow, ByVal info As ErrorInfo)
            PropertyValidators.EmptyStringValidate(row.Department, info, Resources.Resources.Department)
            If info.ErrorType <> ErrorType.Critical Then
                PropertyValidator.ValidateDepartment(row.PO.BOSBase, row.Department, info, row.PO.CheckDBCacheRelevance)
            End If
        End Sub

        ''' <summary>
        ''' Validates the employee code the same way, against the employee cache, and is registered
        ''' for the EmplCode column.
        ''' </summary>
        Private Shared Sub ValidateTabNum(ByVal row As WGConstFeeHoldSpecificationRow, ByVal info As ErrorInfo)
            PropertyValidators.EmptyStringValidate(row.EmplCode, info, Resources.Resources.TabelNum)
            If info.ErrorType <> ErrorType.Critical Then
                PropertyValidator.ValidateEmployeeCode(row.PO.BOSBase, row.EmplCode, info, row.PO.CheckDBCacheRelevance)
            End If
        End Sub

        ''' <summary>
        ''' SummaR uses PositiveValidate, while Days and Hours only use NonNegativeValidate.
        ''' </summary>
        Private Shared Sub ValidateSummaR(ByVal row As WGConstFeeHoldSpecificationRow, ByVal info As ErrorInfo)
            PropertyValidators.PositiveValidate(row.SummaR, info, Core.Resources.Summa)
        End Sub

        Private Shared Sub ValidateDay(ByVal row As WGConstFeeHoldSpecificationRow, ByVal info As ErrorInfo)
            PropertyValidators.NonNegativeValidate(row.Days, info, Core.Resources.Day)
        End Sub

        Private Shared Sub ValidateHour(ByVal row As WGConstFeeHoldSpecificationRow, ByVal info As ErrorInfo)
            PropertyValidators.NonNegativeValidate(row.Hours, info, Core.Resources.Time)
        End Sub

        ''' <summary>
        ''' Registers the validators once per type, keyed by the same column names that the setters
        ''' pass to ResetForceValidationBit.
        ''' </summary>
        Shared Sub New()
            RegisterPropertyValidators(GetType(WGConstFeeHoldSpecificationRow), True, New Dictionary(Of String, Action(Of DocumentGridRow, ErrorInfo))() _
                                       From {
                                            {"Department", AddressOf ValidateDepartment},
                                            {"EmplCode", AddressOf ValidateTabNum},
                                            {"Days", AddressOf ValidateDay},
                                            {"Hours", AddressOf ValidateHour},
                                            {"SummaR", AddressOf ValidateSummaR}
                                            })
        End Sub
    End Class

End Class
