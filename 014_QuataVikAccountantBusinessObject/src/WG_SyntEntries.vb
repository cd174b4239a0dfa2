' Keeps a list of employees and departments for a calculation month, and turns each employee's
' wage entries for that month into system-generated ledger entries. Department and CalcDate travel
' in the document body through FillBody and ParseBody. The employee rows live in a separate table
' that Load, Store and Delete read and write through stored procedures. Store validates the
' document, optionally rebuilds its entries with GenerateSystemEntries, and drops the employees
' that call marked in EmplListForRemove. It then rewrites the row table and ends with the base
' Document.Store. The row validators read the document's CheckDBCacheRelevance flag, which the
' constructor sets from the document's new, draft or deleted state.
Imports QuataVik.Core.Data
Imports System.Data.SqlClient
Imports System.Linq
Imports QuataVik.Core
Imports QuataVik.Core.Exchange
Imports QuataVik.Accountant.BusinessObjects.Exchange


''' <summary>
''' Document whose grid is a list of SyntEntriesSpecificationRow. Its own Department and EmplCode
''' are header values, separate from the same-named properties on each row.
''' </summary>
Public Class WG_SyntEntries
    Inherits Document

    ''' <summary>
    ''' One employee line of the grid. The Department and EmplCode setters call
    ''' ResetForceValidationBit only when the value really changes, so assigning the same value
    ''' again leaves the validation state as it was.
    ''' </summary>
    Public Class SyntEntriesSpecificationRow
        Inherits DocumentGridRow



        ''' <summary>
        ''' Starts as an empty string rather than Nothing, so a fresh row has a defined value for
        ''' the setter comparison and the validators.
        ''' </summary>
        Private _department As String = String.Empty

        ''' <summary>службы</summary>
        <DocumentGridColumn("Department")>
        Public Property Department As String
            Get
                Return _department
            End Get
            Set(value As String)
                ' Visual Basic string comparison treats Nothing and "" as equal, so assigning
                ' Nothing to an empty field is not counted as a change.
                If _department <> value Then
                    ResetForceValidationBit("Department")
                    _department = value
                End If
            End Set
        End Property

        Private _emplCode As String = String.Empty

        ''' <summary>Табельный номер сотрудника</summary>
        <DocumentGridColumn("EmplCode")>
        Public Property EmplCode As String
            Get
                Return _emplCode
            End Get
            Set(value As String)
                ' Same change-only rule as Department: the bit for "EmplCode" is reset only on a
                ' real change.
                If _emplCode <> value Then
                    ResetForceValidationBit("EmplCode")
                    _emplCode = value
                End If
            End Set
        End Property

        ''' <summary>Код сотрудника</summary>
        <DocumentGridColumn("EmplID")>
        Public Property EmplID As Integer

        ''' <summary>Имя сотрудника</summary>
        <DocumentGridColumn("EmplName")>
        Public Property EmplName As String

        ''' <summary>
        ''' [RowNumDB]
        ''' </summary>
        <DocumentGridColumn("RowNum")>
        Public Property RowNum As Short

        ''' <summary>
        ''' Runs once for the type. It registers ValidateDepartment for the Department column and
        ''' ValidateTabNum for the EmplCode column; EmplID, EmplName and RowNum get no validator
        ''' here.
        ''' </summary>
        Shared Sub New()
            RegisterPropertyValidators(GetType(SyntEntriesSpecificationRow),
                True, New Dictionary(Of String, Action(Of DocumentGridRow, DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)) From
                {
                    {"Department", AddressOf ValidateDepartment},
                    {"EmplCode", AddressOf ValidateTabNum}
                })
        End Sub

        ''' <summary>
        ''' The owning document is passed as the PersistableObject. The validators later reach it
        ''' through row.PO to get BOSBase and CheckDBCacheRelevance. EmplName is set to "" so it is
        ''' never Nothing.
        ''' </summary>
        Sub New(po As PersistableObject)
            MyBase.New(po)
            Me.EmplName = ""
        End Sub

        ''' <summary>
        ''' Runs in two stages. The empty-string check runs first, and the employee-code lookup runs
        ''' only when that check did not set a Critical error. So a blank code reports one error,
        ''' not a second lookup failure. The last argument passes the document's
        ''' CheckDBCacheRelevance flag to the lookup.
        ''' </summary>
        Private Shared Sub ValidateTabNum(row As SyntEntriesSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            PropertyValidators.EmptyStringValidate(row.EmplCode, info, Resources.Resources.TabelNum)
            If info.ErrorType <> DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical Then
                PropertyValidator.ValidateEmployeeCode(row.PO.BOSBase, row.EmplCode, info, row.PO.CheckDBCacheRelevance())
            End If
        End Sub


        ''' <summary>
        ''' Same two-stage pattern for the department code: the empty check first, then the
        ''' directory check unless the first stage set a Critical error.
        ''' </summary>
        Private Shared Sub ValidateDepartment(row As SyntEntriesSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            PropertyValidators.EmptyStringValidate(row.Department, info, Resources.Resources.Department)
            If info.ErrorType <> DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical Then
                PropertyValidator.ValidateDepartment(row.PO.BOSBase, row.Department, info, row.PO.CheckDBCacheRelevance())
            End If
        End Sub
    End Class


    ''' <summary>
    ''' GenerateSystemEntries clears this list and fills it with employees that have no wage entries
    ''' in the calculation month. Store removes those rows from SyntEntriesEmplList. It holds
    ''' whatever the most recent GenerateSystemEntries call left in it.
    ''' </summary>
    Private EmplListForRemove As New List(Of SyntEntriesSpecificationRow)
    ''' <summary>
    ''' Header department, stored in the document body under the key "Department".
    ''' </summary>
    Private _Department As String = ""
    Property Department As String
        Get
            Return _Department
        End Get
        Set(value As String)
            _Department = value
        End Set
    End Property

    Private _EmplCode As String = ""
    Public Property EmplCode() As String
        Get
            Return _EmplCode
        End Get

        Set(ByVal value As String)
            _EmplCode = value
        End Set
    End Property

    ''' <summary>
    ''' Employee rows of the grid. Load adds to it only when it is empty. Store validates it,
    ''' inserts it into the row table and passes it to WGEngine.
    ''' </summary>
    Private _SyntEntriesEmplList As New List(Of SyntEntriesSpecificationRow)
    Public Property SyntEntriesEmplList As List(Of SyntEntriesSpecificationRow)
        Get
            Return _SyntEntriesEmplList
        End Get
        Set(value As List(Of SyntEntriesSpecificationRow))
            _SyntEntriesEmplList = value
        End Set
    End Property

    ''' <summary>
    ''' Nullable calculation date. GenerateSystemEntries reads CalcDate.Value, so it must have a
    ''' value before entries are generated.
    ''' </summary>
    Private _CalcDate As Date?
    Public Property CalcDate As Date?
        Get
            Return _CalcDate
        End Get
        Set(value As Date?)
            _CalcDate = value
        End Set
    End Property

    ''' <summary>
    ''' Creates an unsaved document: Guid.Empty makes the full constructor skip Load.
    ''' </summary>
    Public Sub New(BOS As BusinessObjectsServer)
        MyClass.New(BOS, Guid.Empty)
    End Sub

    ''' <summary>
    ''' Loads the stored document and its employee rows when an identifier is given, then works out
    ''' the document's state.
    ''' </summary>
    Public Sub New(BOS As BusinessObjectsServer, mISN As Guid)
        MyBase.New(BOS, True)
        If mISN <> Guid.Empty Then
            Load(mISN)
        End If
        ' True when the document is not yet in the database, or is a draft or deleted. Store uses
        ' the same flag to choose full validation and to rewrite the row table.
        Me.StateNewOrDraftOrDeleted = (Not Me.StoredInDb) OrElse Me.IsDraftOrDeleted
        Me.CheckDBCacheRelevance = Me.StateNewOrDraftOrDeleted
        ' For a stored document that is neither draft nor deleted, the department and employee
        ' caches are refreshed here, once, up front.
        If Not Me.CheckDBCacheRelevance Then
            BOS.Cache.CodeCaptionCache("DEPARTMENTS").ReloadIfNecessary()
            BOS.Cache.Employees.ReloadIfNecessary()
        End If
    End Sub

    ''' <summary>
    ''' Writes the shared fields through CommonFillBody, then the two header fields. The key strings
    ''' must match the ones ParseBody reads.
    ''' </summary>
    Protected Overrides Sub FillBody(bodyWriter As DocumentBodyWriter)
        CommonFillBody(bodyWriter)
        bodyWriter.WriteString("Department", Me.Department)
        bodyWriter.WriteDate("CalcDate", CalcDate)
    End Sub

    ''' <summary>
    ''' Mirror of FillBody: reads the common fields first, then Department and CalcDate by the same
    ''' keys.
    ''' </summary>
    Protected Overrides Sub ParseBody(bodyReader As DocumentBodyReader)
        CommonParseBody(bodyReader)
        With bodyReader
            Me.Department = .GetString("Department")
            CalcDate = .GetDate("CalcDate")
        End With
    End Sub

    ''' <summary>
    ''' The base class loads the document itself, then asp_LoadWGDocsList supplies its employee
    ''' rows.
    ''' </summary>
    Public Overrides Sub Load(mISN As Guid)
        MyBase.Load(mISN)
        'Таблица WDocsList
        If Me.SyntEntriesEmplList.Count = 0 Then
            Using cmd As New SqlCommand
                cmd.Connection = BOS.Connection
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "asp_LoadWGDocsList"
                With cmd.Parameters
                    Dim SyntAccountCodeDb As SyntEntriesSpecificationRow
                    .Add("@ISN", SqlDbType.UniqueIdentifier).Value = mISN
                    ' ExecuteReader needs BOS.Connection to be open already. Column positions are
                    ' looked up by name once, before the read loop.
                    Using rdr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                        With rdr
                            Dim oID As Integer = .GetOrdinal("fEMPLID")
                            Dim oNAME As Integer = .GetOrdinal("fEMPLNAME")
                            Dim oCODE As Integer = .GetOrdinal("fEMPLCODE")
                            Dim oDEPARTMENT As Integer = .GetOrdinal("fDEPARTMENT")
                            Dim oRowNum As Integer = .GetOrdinal("fROWNUM")
                            While .Read
                                ' Each record becomes a row owned by this document. There are no
                                ' DBNull checks, so a NULL in any of these columns makes the typed
                                ' Get call throw.
                                SyntAccountCodeDb = New SyntEntriesSpecificationRow(Me)
                                SyntAccountCodeDb.RowNum = .GetInt16(oRowNum)
                                SyntAccountCodeDb.EmplID = .GetInt32(oID)
                                SyntAccountCodeDb.EmplName = .GetString(oNAME)
                                SyntAccountCodeDb.Department = .GetString(oDEPARTMENT)
                                SyntAccountCodeDb.EmplCode = .GetString(oCODE)
                                Me.SyntEntriesEmplList.Add(SyntAccountCodeDb)
                            End While
                        End With
                    End Using
                End With
            End Using
        End If
    End Sub

    ''' <summary>
    ''' The order matters: cheap checks and validation come first, then regeneration of entries,
    ''' then the duplicate check. Removing rows, writing the table and the base Store come last, and
    ''' only when ProcessStoreMode returns False.
    ''' </summary>
    Public Overrides Sub Store(sr As StoreRequest)

        ' A document with no employee rows is rejected before anything else runs, with the error
        ' tied to the "EmplList" field.
        If Me.SyntEntriesEmplList.Count = 0 Then
            Throw New QuataVik.Core.ASException(String.Format(QuataVik.Core.Resources.NamedListIsEpmty,
                                                             Accountant.BusinessObjects.Resources.Resources.
                                                                WgRepEmployList), "EmplList")
        End If

        RemoveIllegalChars()

        ' A new, draft or deleted document gets full validation. Both dates are checked against
        ' the wage-calculation rules, DocDate against the working period, employee IDs are
        ' resolved again from their codes, and every row is validated. A stored document in any
        ' other state only has both dates checked against the working period.
        If Me.StateNewOrDraftOrDeleted Then
            BOS.CS.CheckWGCalcDate(Me.DocDate, DecodeDocType(Me.DocType, False), True, True, "Date")
            BOS.CS.CheckWGCalcDate(Me.CalcDate, DecodeDocType(Me.DocType, False), False, True, "CalcDate")
            BOS.CS.CheckWorkingPeriod(Me.DocDate, True, "Date")

            ' The employee cache is reloaded before the codes are turned into IDs, so employees
            ' added since the last load can be found.
            BOS.Cache.Employees.ReloadIfNecessary()
            For Each obj As SyntEntriesSpecificationRow In Me.SyntEntriesEmplList
                ' Overwrites any EmplID read in Load with the ID for the current code.
                obj.EmplID = GetEmployeeIdFromCode(BOS, obj.EmplCode, Nothing, False)
            Next
            ' The department cache is refreshed just before ValidateList, so ValidateDepartment
            ' checks against current data.
            BOS.Cache.CodeCaptionCache("DEPARTMENTS").ReloadIfNecessary()
            DocumentGridRow.ValidateList(SyntEntriesEmplList, Nothing, False)


        Else
            BOS.CS.CheckWorkingPeriod(Me.DocDate, True, "Date")
            BOS.CS.CheckWorkingPeriod(Me.CalcDate, True, "CalcDate")
        End If

        'Regenerate
        If sr.RegenerateEntries AndAlso ValidateOnRegenerateSystemEntries(sr) Then
            Dim GeneratedEntriesList As List(Of EntriesEngine.EntriesRow) = GenerateSystemEntries()

            SetNewEntryList()

            If GeneratedEntriesList.Count > 0 Then
                For Each entr In GeneratedEntriesList
                    AddNewEntry(entr)
                Next
            Else
                Throw New ASException(
                    Resources.Resources.ValidEmplListWEntries, "EmplList")
            End If
        End If

        ' The duplicate-code check runs after regeneration, over the full list, including
        ' employees about to be removed below.
        ValidateRepeatedRows()

        If Not ProcessStoreMode(sr) Then

            ' Marked employees are removed only if at least one row would remain. For example,
            ' with three rows of which three are marked, 3 < 3 is False and the save fails. With
            ' nothing marked, 0 < n always passes.
            If EmplListForRemove.Count < Me.SyntEntriesEmplList.Count Then
                For Each obj As SyntEntriesSpecificationRow In EmplListForRemove
                    Me.SyntEntriesEmplList.Remove(obj)
                Next
            Else
                Throw New ASException(
                    Resources.Resources.ValidEmplListWEntries, "EmplList")
            End If


            ' A document not yet in the database checks both entries and salary calculation for
            ' every employee against CalcDate. A stored one checks entries only. In both cases the
            ' document's ISN is passed.
            If Not Me.StoredInDb Then
                For Each obj In Me.SyntEntriesEmplList
                    BOS.CS.CheckEntriesSingle(obj.EmplID, False, ISN)
                    BOS.CS.CheckCalcSalarySingle(obj.EmplID, CalcDate, True)
                Next
            Else
                For Each obj In Me.SyntEntriesEmplList
                    BOS.CS.CheckEntriesSingle(obj.EmplID, False, ISN)
                Next

            End If

            ' A stored document being rewritten loses its old rows first, so the insert loop below
            ' does not add to them. A new document has no rows to delete.
            If StoredInDb AndAlso StateNewOrDraftOrDeleted Then
                DeleteWGDocsList()
            End If

            ' The document total is the sum of SummNCC over the stored entry list. It is 0 when
            ' that list is empty.
            Summ = CalcGLEntriesListSummNCC()

            GettingIdentifiersFromCodes()
            ' Rows are inserted only for new, draft or deleted documents. RowNum is numbered 0, 1,
            ' 2 in list order, whatever RowNum was loaded earlier. Days, Hours, Summa and SummaR
            ' are always written as 0. Department is sent as a three-character NChar.
            If StateNewOrDraftOrDeleted AndAlso Me.SyntEntriesEmplList.Count <> 0 Then
                Dim i As Short = 0
                For Each FooterRow In Me.SyntEntriesEmplList
                    Using sc As New SqlCommand
                        sc.Connection = BOS.Connection
                        sc.CommandType = CommandType.StoredProcedure
                        sc.CommandText = "asp_addWGDocsList"
                        With sc.Parameters
                            .Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                            .Add("@RowNum", SqlDbType.SmallInt).Value = i
                            .Add("@EmplID", SqlDbType.Int).Value = FooterRow.EmplID
                            .Add("@Department", SqlDbType.NChar, 3).Value = FooterRow.Department
                            .Add("@Days", SqlDbType.SmallMoney).Value = 0
                            .Add("@Hours", SqlDbType.Money).Value = 0
                            .Add("@Summa", SqlDbType.Money).Value = 0
                            .Add("@SummaR", SqlDbType.Money).Value = 0
                        End With
                        ' Raising i before the insert does not change @RowNum, because the value
                        ' was already copied into the parameter, so the first row is stored with
                        ' 0.
                        i += 1
                        sc.ExecuteNonQuery()
                    End Using
                Next
            End If
            ' After the row table is written, WGEngine receives the final employee list and
            ' CalcDate. The base Store runs last.
            If Me.SyntEntriesEmplList.Count <> 0 Then
                WGEngine.UpdateWENTRIESRowsAfterGenerateSyntEntries(Me.SyntEntriesEmplList, CalcDate)
            End If
            MyBase.Store(sr)
        End If

    End Sub

    ''' <summary>
    ''' Resolves the header EmplCode into EmplIDRespIn without a row context.
    ''' </summary>
    Protected Overrides Sub GettingIdentifiersFromCodes()
        EmplIDRespIn = GetEmployeeIDFromEmployeeCode(BOS, EmplCode, Nothing)
    End Sub
    ''' <summary>
    ''' Compares every pair of rows by trimmed EmplCode, skipping a row compared with itself by
    ''' reference. The first match throws with that code. For example, "A12 " and "A12" count as
    ''' duplicates. Two blank codes also match each other.
    ''' </summary>
    Protected Overridable Sub ValidateRepeatedRows()

        Dim tbl As String
        For Each row In Me.SyntEntriesEmplList
            tbl = row.EmplCode.Trim
            For Each otherRow In Me.SyntEntriesEmplList
                If row IsNot otherRow Then
                    If tbl = otherRow.EmplCode.Trim Then
                        Throw New ASException(String.Format(Resources.Resources.ValidEmplList, tbl), "EmplList")
                    End If
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' The function name serves as the accumulator: it starts at 0 and adds each stored entry's
    ''' SummNCC.
    ''' </summary>
    Private Function CalcGLEntriesListSummNCC() As Decimal
        CalcGLEntriesListSummNCC = 0D
        For Each row In Me.GetStoredEntriesList()
            CalcGLEntriesListSummNCC += row.SummNCC
        Next
    End Function

    ''' <summary>
    ''' The employee rows are deleted before the base deletion, whatever the value of IsFullDelete.
    ''' </summary>
    Public Overrides Sub Delete(Optional IsFullDelete As Boolean = False)
        DeleteWGDocsList()
        MyBase.Delete(IsFullDelete)
    End Sub
    ''' <summary>
    ''' This document type cannot be copied: Clone always throws.
    ''' </summary>
    Friend Overrides Function Clone() As Document
        Throw New ASException(Resources.Resources.NotExistCopyForWGDocs)
    End Function

    ''' <summary>
    ''' Deletes every row-table record for this document's ISN through asp_deleteWGDocsList. Store
    ''' and Delete share it.
    ''' </summary>
    Private Sub DeleteWGDocsList()
        Using sc As New SqlCommand
            sc.Connection = BOS.Connection
            sc.CommandType = CommandType.StoredProcedure
            sc.CommandText = "asp_deleteWGDocsList"
            With sc.Parameters
                .Add("@ISN", SqlDbType.UniqueIdentifier).Value = Me.ISN
            End With
            sc.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Builds one exchange object from the header fields, plus one specification entry per employee
    ''' row. Only EmployeeCode and Department are exported; IDs and names are not.
    ''' DocHasSystemEntries is True when EntryState is either of the two SystemGenerated states.
    ''' Manual entries are attached as they are.
    ''' </summary>
    Public Overrides Function PrepareToExport() As ExchangeBase()
        Dim result As New Accountant.BusinessObjects.Exchange.WGSyntEntries()
        With result
            .DocumentNumber = Me.DocNum
            .DocumentDate = Me.DocDate
            .Comment = Me.Comment
            .Department = Me.Department
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2
            .CalcDate = CalcDate
            Dim newrow As QuataVik.Accountant.BusinessObjects.Exchange.SyntEntriesSpecificationRow

            .Specification = New List(Of Accountant.BusinessObjects.Exchange.SyntEntriesSpecificationRow)
            For Each row In SyntEntriesEmplList
                newrow = New Accountant.BusinessObjects.Exchange.SyntEntriesSpecificationRow
                newrow.EmployeeCode = row.EmplCode
                newrow.Department = row.Department
                .Specification.Add(newrow)
            Next

            .IsDraft = Me.IsDraftOrDeleted
            .IsDeleted = Me.IsDeleted
            .DocHasSystemEntries = ({EntryStates.SystemGenerated_Processed, EntryStates.SystemGenerated_Draft}).Contains(Me.EntryState)

            .ManualEntriesList = Me.GetManualEntriesList()
        End With
        Return New ExchangeBase() {result}
    End Function

    ''' <summary>
    ''' Builds entries one employee at a time from that employee's wage entries for the calculation
    ''' month. Ordinary postings go to result. The split postings for fee/hold codes 942 and 943 go
    ''' to result2, together with their tax and pension entries. Each list is compacted on its own,
    ''' and result2 is appended last. Employees with no wage entries are added to EmplListForRemove.
    ''' </summary>
    Public Overrides Function GenerateSystemEntries() As List(Of EntriesEngine.EntriesRow)

        Dim result As New List(Of EntriesEngine.EntriesRow)
        Dim result2 As New List(Of EntriesEngine.EntriesRow)
        EmplListForRemove.Clear()

        ' Both bounds of the wage-entry query use the first day of CalcDate's month. For example,
        ' a CalcDate on the 17th gives the 1st of the same month and year.
        Dim WorkingDate As Date = DateSerial(Year(CalcDate.Value), Month(CalcDate.Value), 1)


        Dim e942IncTax As Decimal = 0D
        Dim e942Fro As Decimal = 0D
        Dim e942Max As Decimal = 0D
        Dim e943IncTax As Decimal = 0D
        Dim e943Fro As Decimal = 0D
        Dim e943Max As Decimal = 0D
        Dim AccCodeDb943 As String = ""
        Dim AccID903 As String = ""
        Dim Analytic1CodeDb943 As String = ""
        Dim Analytic2CodeDb943 As String = ""
        Dim a1CodeDb943 As String = ""
        Dim a2CodeDb943 As String = ""

        Dim SummaR As Decimal = 0D

        Dim Exist942 As Boolean = False
        Dim Exist943 As Boolean = False
        ' When the header AnalyticGroup1 or AnalyticGroup2 is non-blank, it replaces the entry's
        ' own analytic code on every account that carries that analytic.
        Dim Use2Analytics As Boolean = Not String.IsNullOrWhiteSpace(AnalyticGroup1)
        Dim Use3Analytics As Boolean = Not String.IsNullOrWhiteSpace(AnalyticGroup2)

        BOS.Cache.Accounts.ReloadIfNecessary()

        Dim oAcc As Directories.AccountsCacheRow

        ' The six tax, stamp-fee and pension totals are set back to 0 for each employee before
        ' that employee's entries are read.
        For Each EmplRow In Me.SyntEntriesEmplList

            e942IncTax = 0D
            e942Fro = 0D
            e942Max = 0D
            e943IncTax = 0D
            e943Fro = 0D
            e943Max = 0D

            ' Loads the employee's wage entries for the month, filtered on fFEEHOLD by the
            ' condition that CreateListCondition builds from the given code string.
            Dim WEntriesList = BOS.CS.LoadWEntriesRows(EmplRow.EmplID, WorkingDate, WorkingDate,
                                                   Core.StringExtension.CreateListCondition("- 905 951 971 948", "fFEEHOLD", " ", True))

            Dim WgEntries_942 As List(Of Engines.WGEngine.WGEntriesRow)
            ' Contains matches the code anywhere inside FeeHold, not only an exact "942".
            WgEntries_942 = WEntriesList.FindAll(Function(x) x.FeeHold.Contains("942"))

            If WgEntries_942 IsNot Nothing Then
                For Each wgEntry In WgEntries_942

                    ' Exist942 ends up holding the SplitVacEntries flag of the last matching
                    ' entry, and totals grow only for flagged entries. For example, with two 942
                    ' entries flagged True then False, only the first is summed and Exist942 ends
                    ' False.
                    Exist942 = wgEntry.SplitVacEntries

                    If Exist942 Then
                        e942IncTax += wgEntry.SummaIncTax
                        e942Fro += wgEntry.SummStampFee
                        e942Max += wgEntry.SummMandPens
                    End If

                Next
            End If

            Dim WgEntries_943 As List(Of Engines.WGEngine.WGEntriesRow)
            WgEntries_943 = WEntriesList.FindAll(Function(x) x.FeeHold.Contains("943"))

            If WgEntries_943 IsNot Nothing Then
                For Each wgEntry In WgEntries_943
                    ' 943 entries count only when they have a corresponding account, and their
                    ' totals follow the same flag rule as 942.
                    If Not String.IsNullOrWhiteSpace(wgEntry.AccCorr) Then
                        Exist943 = wgEntry.SplitVacEntries

                        If Exist943 Then
                            e943IncTax += wgEntry.SummaIncTax
                            e943Fro += wgEntry.SummStampFee
                            e943Max += wgEntry.SummMandPens

                            ' Once the 943 pension total is non-zero, it picks the 903 account:
                            ' AccCorr of the first entry whose FeeHold contains "903", otherwise
                            ' the configured account for code "903". That account's analytics take
                            ' the header groups when the account carries them.
                            If e943Max <> 0 Then
                                Dim WgEntries_903 As Engines.WGEngine.WGEntriesRow
                                WgEntries_903 = WEntriesList.Find(Function(x) x.FeeHold.Contains("903"))

                                If WgEntries_903 IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(WgEntries_903.AccCorr) Then
                                    AccID903 = WgEntries_903.AccCorr
                                Else
                                    AccID903 = BOS.CS.GetFeeHoldAccCode("903")
                                End If

                                oAcc = BOS.Cache.Accounts.GetAccountByCode(AccID903, False)
                                If oAcc IsNot Nothing Then
                                    If oAcc.Analytic1 Then
                                        a1CodeDb943 = AnalyticGroup1
                                    End If
                                    If oAcc.Analytic2 Then
                                        a2CodeDb943 = AnalyticGroup2
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next

            End If


            ' An employee with no wage entries produces no postings and is marked for removal in
            ' the Else branch.
            If WEntriesList.Count > 0 Then

                BOS.Cache.Partners.ReloadIfNecessary()

                For Each wEntry In WEntriesList

                    ' Zero amounts are skipped. The rest are posted only when FeeHold is exactly
                    ' "900" or "943", or when FHCalcDue is False.
                    If wEntry.SummaR <> 0 Then
                        If wEntry.FeeHold = "900" OrElse wEntry.FeeHold = "943" OrElse Not wEntry.FHCalcDue Then

                            Dim PartCodeDb As String = ""
                            Dim PartCodeCr As String = ""
                            Dim PartCache As Directories.PartnersCacheRow

                            ' A partner ID of -1 means no partner. The partner code also stays ""
                            ' when the ID is not in the cache.
                            If wEntry.PartID <> -1 Then
                                PartCache = BOS.Cache.Partners.GetPartnerByID(wEntry.PartID, False)
                                If PartCache IsNot Nothing Then PartCodeDb = PartCache.PartCode
                            End If

                            If wEntry.PartIDCor <> -1 Then
                                PartCache = BOS.Cache.Partners.GetPartnerByID(wEntry.PartIDCor, False)
                                If PartCache IsNot Nothing Then PartCodeCr = PartCache.PartCode
                            End If

                            Dim Analytic1CodeDb As String = ""
                            Dim Analytic2CodeDb As String = ""
                            Dim Analytic1CodeCr As String = ""
                            Dim Analytic2CodeCr As String = ""

                            ' When ParamAnalyticsCount is 0, all four analytic codes stay "".
                            If Me.ParamAnalyticsCount <> 0 Then

                                Dim e903_900_940_And_903_904_906_989_To900 As Boolean '903, 904, 906, 989 разносить аналитики не надо

                                ' True only when FeeHold is none of the six listed codes. For
                                ' those six, an account analytic stays "" unless a header group is
                                ' set. For example, "911" with a blank header AnalyticGroup1
                                ' leaves Analytic1CodeDb empty.
                                e903_900_940_And_903_904_906_989_To900 = Not wEntry.FeeHold.
                                    Inlist("900", "903", "904", "906", "911", "989")

                                ' Debit side: the analytics come from the entry account Acc, and
                                ' only when the cached account says it carries them.
                                If Not String.IsNullOrWhiteSpace(wEntry.Acc) Then
                                    oAcc = BOS.Cache.Accounts.GetAccountByCode(wEntry.Acc, False)
                                    If oAcc IsNot Nothing Then
                                        If oAcc.Analytic1 Then
                                            If Use2Analytics Then
                                                Analytic1CodeDb = AnalyticGroup1
                                            Else
                                                If e903_900_940_And_903_904_906_989_To900 Then
                                                    Analytic1CodeDb = wEntry.AnalyticGroup1
                                                End If
                                            End If
                                        End If

                                        If oAcc.Analytic2 Then
                                            If Use3Analytics Then
                                                Analytic2CodeDb = AnalyticGroup2
                                            Else
                                                If e903_900_940_And_903_904_906_989_To900 Then
                                                    Analytic2CodeDb = wEntry.AnalyticGroup2
                                                End If
                                            End If
                                        End If
                                    End If
                                End If

                                ' Credit side: the same rules applied to the corresponding account
                                ' AccCorr.
                                If Not String.IsNullOrWhiteSpace(wEntry.AccCorr) Then
                                    oAcc = BOS.Cache.Accounts.GetAccountByCode(wEntry.AccCorr, False)
                                    If oAcc IsNot Nothing Then
                                        If oAcc.Analytic1 Then
                                            If Use2Analytics Then
                                                Analytic1CodeCr = AnalyticGroup1
                                            Else
                                                If e903_900_940_And_903_904_906_989_To900 Then
                                                    Analytic1CodeCr = wEntry.AnalyticGroup1
                                                End If
                                            End If
                                        End If

                                        If oAcc.Analytic2 Then
                                            If Use3Analytics Then
                                                Analytic2CodeCr = AnalyticGroup2
                                            Else
                                                If e903_900_940_And_903_904_906_989_To900 Then
                                                    Analytic2CodeCr = wEntry.AnalyticGroup2
                                                End If
                                            End If
                                        End If
                                    End If
                                End If

                            End If

                            ' For 942 with Exist942 set, the main posting is Acc to AccCorr for
                            ' SummaR. Income-tax and pension postings reverse the accounts and
                            ' partners and go into result2. Whether they are made depends on the
                            ' employee totals, but their amounts are this entry's own SummaIncTax
                            ' and SummMandPens.
                            If wEntry.FeeHold = "942" Then
                                If Exist942 Then
                                    ' Inside the initializer, .SummCurr = .SummNCC reads the value
                                    ' just assigned, so both amounts are equal. The debit currency
                                    ' is BOS.NCC and the credit currency is the document's
                                    ' CurrCode.
                                    result2.Add(New EntriesEngine.EntriesRow(Me) With {
                                    .SyntAccountCodeDb = wEntry.Acc,
                                    .PartCodeDb = PartCodeDb, .Analytic1CodeDb = Analytic1CodeDb, .Analytic2CodeDb = Analytic2CodeDb,
                                    .CurrCodeDb = BOS.NCC,
                                    .SyntAccountCodeCr = wEntry.AccCorr,
                                    .PartCodeCr = PartCodeCr, .Analytic1CodeCr = Analytic1CodeCr, .Analytic2CodeCr = Analytic2CodeCr,
                                    .CurrCodeCr = CurrCode,
                                    .SummNCC = wEntry.SummaR,
                                    .SummCurr = .SummNCC,
                                    .Comment = Resources.Resources.FeesHolds942, .IsSystemGenerated = True})
                                    If Not e942IncTax = 0 Then
                                        result2.Add(New EntriesEngine.EntriesRow(Me) With {
                                        .SyntAccountCodeDb = wEntry.AccCorr,
                                        .PartCodeDb = PartCodeCr, .Analytic1CodeDb = Analytic1CodeCr, .Analytic2CodeDb = Analytic2CodeCr,
                                        .CurrCodeDb = BOS.NCC,
                                        .SyntAccountCodeCr = wEntry.Acc,
                                        .PartCodeCr = PartCodeDb, .Analytic1CodeCr = Analytic1CodeDb, .Analytic2CodeCr = Analytic2CodeDb,
                                        .CurrCodeCr = CurrCode,
                                        .SummNCC = wEntry.SummaIncTax,
                                        .SummCurr = .SummNCC,
                                        .Comment = Resources.Resources.IncomeTaxSummFor942, .IsSystemGenerated = True})
                                    End If

                                    If Not e942Max = 0 Then
                                        result2.Add(New EntriesEngine.EntriesRow(Me) With {
                                        .SyntAccountCodeDb = wEntry.AccCorr,
                                        .PartCodeDb = PartCodeCr, .Analytic1CodeDb = Analytic1CodeCr, .Analytic2CodeDb = Analytic2CodeCr,
                                        .CurrCodeDb = BOS.NCC,
                                        .SyntAccountCodeCr = wEntry.Acc,
                                        .PartCodeCr = PartCodeDb, .Analytic1CodeCr = Analytic1CodeDb, .Analytic2CodeCr = Analytic2CodeDb,
                                        .CurrCodeCr = CurrCode,
                                        .SummNCC = wEntry.SummMandPens,
                                        .SummCurr = .SummNCC,
                                        .Comment = Resources.Resources.PensionSummFor942, .IsSystemGenerated = True})
                                    End If
                                Else
                                    ' Without the flag, a 942 entry posts as an ordinary entry
                                    ' carrying the document's Comment.
                                    result.Add(New EntriesEngine.EntriesRow(Me) With {
                                       .SyntAccountCodeDb = wEntry.Acc,
                                       .PartCodeDb = PartCodeDb, .Analytic1CodeDb = Analytic1CodeDb, .Analytic2CodeDb = Analytic2CodeDb,
                                       .CurrCodeDb = BOS.NCC,
                                       .SyntAccountCodeCr = wEntry.AccCorr,
                                       .PartCodeCr = PartCodeCr, .Analytic1CodeCr = Analytic1CodeCr, .Analytic2CodeCr = Analytic2CodeCr,
                                       .CurrCodeCr = CurrCode,
                                       .SummNCC = wEntry.SummaR,
                                       .SummCurr = .SummNCC,
                                       .Comment = Comment, .IsSystemGenerated = True})
                                End If


                            ElseIf wEntry.FeeHold = "943" Then
                                ' For 943 with Exist943 set, it posts the main entry. The tax
                                ' posting is credited to AccCodeDb943 with the 943 analytic codes,
                                ' and the pension posting to the chosen 903 account with
                                ' a1CodeDb943 and a2CodeDb943. All go to result2. Without the
                                ' flag, a 943 entry produces nothing.
                                If Exist943 Then
                                    result2.Add(New EntriesEngine.EntriesRow(Me) With {
                                    .SyntAccountCodeDb = wEntry.Acc,
                                    .PartCodeDb = PartCodeDb, .Analytic1CodeDb = Analytic1CodeDb, .Analytic2CodeDb = Analytic2CodeDb,
                                    .CurrCodeDb = BOS.NCC,
                                    .SyntAccountCodeCr = wEntry.AccCorr,
                                    .PartCodeCr = PartCodeCr, .Analytic1CodeCr = Analytic1CodeCr, .Analytic2CodeCr = Analytic2CodeCr,
                                    .CurrCodeCr = CurrCode,
                                    .SummNCC = wEntry.SummaR,
                                    .SummCurr = .SummNCC,
                                    .Comment = Resources.Resources.FeesHolds942, .IsSystemGenerated = True})

                                    If Not e943IncTax = 0 Then
                                        result2.Add(New EntriesEngine.EntriesRow(Me) With {
                                        .SyntAccountCodeDb = wEntry.AccCorr,
                                        .PartCodeDb = PartCodeCr, .Analytic1CodeDb = Analytic1CodeCr, .Analytic2CodeDb = Analytic2CodeCr,
                                        .CurrCodeDb = BOS.NCC,
                                        .SyntAccountCodeCr = AccCodeDb943,
                                        .PartCodeCr = PartCodeDb, .Analytic1CodeCr = Analytic1CodeDb943, .Analytic2CodeCr = Analytic2CodeDb943,
                                        .CurrCodeCr = CurrCode,
                                        .SummNCC = wEntry.SummaIncTax,
                                        .SummCurr = .SummNCC,
                                        .Comment = Resources.Resources.WgIncomeTax, .IsSystemGenerated = True})
                                    End If

                                    If Not e943Max = 0 Then
                                        result2.Add(New EntriesEngine.EntriesRow(Me) With {
                                        .SyntAccountCodeDb = wEntry.AccCorr,
                                        .PartCodeDb = PartCodeCr, .Analytic1CodeDb = Analytic1CodeCr, .Analytic2CodeDb = Analytic2CodeCr,
                                        .CurrCodeDb = BOS.NCC,
                                        .SyntAccountCodeCr = AccID903,
                                        .PartCodeCr = PartCodeDb, .Analytic1CodeCr = a1CodeDb943, .Analytic2CodeCr = a2CodeDb943,
                                        .CurrCodeCr = CurrCode,
                                        .SummNCC = wEntry.SummMandPens,
                                        .SummCurr = .SummNCC,
                                        .Comment = Resources.Resources.FHPensionSumm, .IsSystemGenerated = True})
                                    End If
                                End If

                            Else

                                ' For the remaining codes, the employee's 942 totals are
                                ' subtracted from SummaR, and a zero difference posts nothing.
                                ' "911" subtracts income tax, "906" and "989" the stamp fee, and
                                ' "903" and "900" the pension. For example, a "903" entry of 1000
                                ' with a 942 pension total of 200 posts 800.
                                Select Case wEntry.FeeHold
                                    Case "911"
                                        If wEntry.SummaR - e942IncTax <> 0 Then
                                            result.Add(New EntriesEngine.EntriesRow(Me) With {
                                           .SyntAccountCodeDb = wEntry.Acc,
                                           .PartCodeDb = PartCodeDb, .Analytic1CodeDb = Analytic1CodeDb, .Analytic2CodeDb = Analytic2CodeDb,
                                           .CurrCodeDb = BOS.NCC,
                                           .SyntAccountCodeCr = wEntry.AccCorr,
                                           .PartCodeCr = PartCodeCr, .Analytic1CodeCr = Analytic1CodeCr, .Analytic2CodeCr = Analytic2CodeCr,
                                           .CurrCodeCr = CurrCode,
                                           .SummNCC = wEntry.SummaR - e942IncTax,
                                           .SummCurr = .SummNCC,
                                           .Comment = Comment, .IsSystemGenerated = True})
                                        End If

                                    Case "906", "989"
                                        If wEntry.SummaR - e942Fro <> 0 Then
                                            result.Add(New EntriesEngine.EntriesRow(Me) With {
                                           .SyntAccountCodeDb = wEntry.Acc,
                                           .PartCodeDb = PartCodeDb, .Analytic1CodeDb = Analytic1CodeDb, .Analytic2CodeDb = Analytic2CodeDb,
                                           .CurrCodeDb = BOS.NCC,
                                           .SyntAccountCodeCr = wEntry.AccCorr,
                                           .PartCodeCr = PartCodeCr, .Analytic1CodeCr = Analytic1CodeCr, .Analytic2CodeCr = Analytic2CodeCr,
                                           .CurrCodeCr = CurrCode,
                                           .SummNCC = wEntry.SummaR - e942Fro,
                                           .SummCurr = .SummNCC,
                                           .Comment = Comment, .IsSystemGenerated = True})
                                        End If
                                    Case "903", "900"
                                        If wEntry.SummaR - e942Max <> 0 Then
                                            result.Add(New EntriesEngine.EntriesRow(Me) With {
                                           .SyntAccountCodeDb = wEntry.Acc,
                                           .PartCodeDb = PartCodeDb, .Analytic1CodeDb = Analytic1CodeDb, .Analytic2CodeDb = Analytic2CodeDb,
                                           .CurrCodeDb = BOS.NCC,
                                           .SyntAccountCodeCr = wEntry.AccCorr,
                                           .PartCodeCr = PartCodeCr, .Analytic1CodeCr = Analytic1CodeCr, .Analytic2CodeCr = Analytic2CodeCr,
                                           .CurrCodeCr = CurrCode,
                                           .SummNCC = wEntry.SummaR - e942Max,
                                           .SummCurr = .SummNCC,
                                           .Comment = Comment, .IsSystemGenerated = True})
                                        End If
                                    Case "904"
                                        If wEntry.SummaR - SummaR <> 0 Then
                                            result.Add(New EntriesEngine.EntriesRow(Me) With {
                                           .SyntAccountCodeDb = wEntry.Acc,
                                           .PartCodeDb = PartCodeDb, .Analytic1CodeDb = Analytic1CodeDb, .Analytic2CodeDb = Analytic2CodeDb,
                                           .CurrCodeDb = BOS.NCC,
                                           .SyntAccountCodeCr = wEntry.AccCorr,
                                           .PartCodeCr = PartCodeCr, .Analytic1CodeCr = Analytic1CodeCr, .Analytic2CodeCr = Analytic2CodeCr,
                                           .CurrCodeCr = CurrCode,
                                           .SummNCC = wEntry.SummaR - SummaR,
                                           .SummCurr = .SummNCC,
                                           .Comment = Comment, .IsSystemGenerated = True})
                                        End If
                                    ' Any other code posts its full SummaR; zero amounts were
                                    ' already filtered out above.
                                    Case Else
                                        result.Add(New EntriesEngine.EntriesRow(Me) With {
                                           .SyntAccountCodeDb = wEntry.Acc,
                                           .PartCodeDb = PartCodeDb, .Analytic1CodeDb = Analytic1CodeDb, .Analytic2CodeDb = Analytic2CodeDb,
                                           .CurrCodeDb = BOS.NCC,
                                           .SyntAccountCodeCr = wEntry.AccCorr,
                                           .PartCodeCr = PartCodeCr, .Analytic1CodeCr = Analytic1CodeCr, .Analytic2CodeCr = Analytic2CodeCr,
                                           .CurrCodeCr = CurrCode,
                                           .SummNCC = wEntry.SummaR,
                                           .SummCurr = .SummNCC,
                                           .Comment = Comment, .IsSystemGenerated = True})

                                End Select
                            End If
                        End If
                    End If


                Next

            Else
                ' Store later removes this employee, unless doing so would empty the list.
                EmplListForRemove.Add(EmplRow)
            End If

        Next

        ' Each list is compacted separately, so split postings are never merged with ordinary ones
        ' and always follow them in the returned list.
        CompactEntries(result)
        CompactEntries(result2)
        For Each ent In result2
            result.Add(ent)
        Next
        Return result
    End Function

End Class
