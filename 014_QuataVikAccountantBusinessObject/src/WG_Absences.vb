' Keeps an absence document that lists employees, each with a number of days, under one fee/hold
' code and department, and turns it into payroll entries. Store validates the list and, for a
' document already saved, clears its old list rows and entries. It then adds one entry per row
' through WGEngine and writes one list row per employee with stored procedures, builds
' transactions and finally lets the base class save the header. Load reads the list back by ISN,
' while FillBody and ParseBody carry only the header fields. Delete and DeleteOneRecord share
' InnerDelete, which validates first and then removes rows and entries for the whole document or
' for one employee.
Imports System
Imports System.Collections.Generic

Imports System.Data
Imports System.Data.SqlClient
Imports QuataVik.Core
Imports QuataVik.Core.Exchange

Public Class WG_Absences
    Inherits Document
    ''' <summary>
    ''' One grid row per employee. The Department, EmplCode and Days setters call
    ''' ResetForceValidationBit for their column only when the value really changes, so assigning
    ''' the same value leaves that column's validation state untouched.
    ''' </summary>
    Public Class WGAbsencesSpecificationRow
        Inherits DocumentGridRow
        Public Sub New(ByVal po As PersistableObject)
            MyBase.New(po)
        End Sub
        Private _department As String = String.Empty
        <DocumentGridColumn("Department")>
        Public Property Department() As String
            Get
                Return Me._department
            End Get
            Set(ByVal value As String)
                If Me._department <> value Then
                    Me.ResetForceValidationBit("Department")
                    Me._department = value
                End If
            End Set
        End Property
        Private _emplCode As String = String.Empty
        <DocumentGridColumn("EmplCode")>
        Public Property EmplCode() As String
            Get
                Return Me._emplCode
            End Get
            Set(ByVal value As String)
                If Me._emplCode <> value Then
                    Me.ResetForceValidationBit("EmplCode")
                    Me._emplCode = value
                End If
            End Set
        End Property
        ''' <summary>
        ''' Has no validator and no change tracking; Store overwrites it from EmplCode unless
        ''' BOS.ConvertMode is set.
        ''' </summary>
        <DocumentGridColumn("EmplID")>
        Public Property EmplID() As Int32
        <DocumentGridColumn("EmplName")>
        Public Property EmplName() As String = String.Empty
        Private _days As Decimal
        <DocumentGridColumn("Days")>
        Public Property Days() As Decimal
            Get
                Return Me._days
            End Get
            Set(ByVal value As System.Decimal)
                If Me._days <> value Then
                    Me.ResetForceValidationBit("Days")
                    Me._days = value
                End If
            End Set
        End Property
        ''' <summary>
        ''' Filled by Load from fROWNUM; Store ignores it and numbers rows by list position instead.
        ''' </summary>
        <DocumentGridColumn("RowNum")>
        Public Property RowNum() As Int16

        ''' <summary>
        ''' Runs once per type and registers validators for the three columns whose setters reset
        ''' the validation bit; the dictionary keys match those column names.
        ''' </summary>
        Shared Sub New()
            RegisterPropertyValidators(GetType(WGAbsencesSpecificationRow), True,
                New Dictionary(Of String, Action(Of DocumentGridRow, DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)) From {
                    {"Department", AddressOf ValidateDepartment},
                    {"EmplCode", AddressOf ValidateTabNum},
                    {"Days", AddressOf ValidateDay}
                })
        End Sub

        ''' <summary>
        ''' The empty-string check runs first, and the department lookup runs only when that check
        ''' did not raise a Critical error, so an empty department gives one error rather than two.
        ''' </summary>
        Private Shared Sub ValidateDepartment(ByVal row As WGAbsencesSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            PropertyValidators.EmptyStringValidate(row.Department, info, Resources.Resources.Department)
            If info.ErrorType <> DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical Then
                PropertyValidator.ValidateDepartment(row.PO.BOSBase, row.Department, info, row.PO.CheckDBCacheRelevance)
            End If
        End Sub
        ''' <summary>
        ''' Same two-step pattern as ValidateDepartment: the employee-code lookup is skipped when
        ''' the code is empty.
        ''' </summary>
        Private Shared Sub ValidateTabNum(ByVal row As WGAbsencesSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            PropertyValidators.EmptyStringValidate(row.EmplCode, info, Resources.Resources.TabelNum)
            If info.ErrorType <> DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical Then
                PropertyValidator.ValidateEmployeeCode(row.PO.BOSBase, row.EmplCode, info, row.PO.CheckDBCacheRelevance)
            End If
        End Sub
        Private Shared Sub ValidateDay(ByVal row As WGAbsencesSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            PropertyValidators.PositiveValidate(row.Days, info, Core.Resources.Day)
        End Sub
    End Class
    Public Property FeeHoldCode() As String = String.Empty
    Public Property Department() As String = String.Empty
    ''' <summary>
    ''' Defaults to True; when False, Store skips the hire/dismissal date check for new documents.
    ''' </summary>
    Public Property CheckEmployeeDateOnDateOff() As Boolean = True

    Public Property EmplList() As List(Of WGAbsencesSpecificationRow) = New List(Of WGAbsencesSpecificationRow)

    Public Sub New(ByVal bos As BusinessObjectsServer)
        Me.New(bos, Guid.Empty)
    End Sub
    ''' <summary>
    ''' Load runs only for a non-empty ISN; CheckDBCacheRelevance is set afterwards, and the row
    ''' validators pass it to their lookups.
    ''' </summary>
    Public Sub New(ByVal bos As BusinessObjectsServer, ByVal isn As Guid)
        MyBase.New(bos, True, String.Empty)

        If isn <> Guid.Empty Then
            Load(isn)
        End If
        CheckDBCacheRelevance = True
    End Sub

    ''' <summary>
    ''' Writes the shared fields and then Department and FeeHoldCode; ParseBody reads them back by
    ''' the same key names, so the writing order does not matter.
    ''' </summary>
    Protected Overrides Sub FillBody(ByVal bodyWriter As DocumentBodyWriter)
        CommonFillBody(bodyWriter)
        bodyWriter.WriteString("Department", Department)
        bodyWriter.WriteString("FeeHoldCode", FeeHoldCode)
    End Sub

    Protected Overrides Sub ParseBody(ByVal bodyReader As DocumentBodyReader)
        CommonParseBody(bodyReader)
        With bodyReader
            Me.FeeHoldCode = .GetString("FeeHoldCode")
            Me.Department = .GetString("Department")
        End With
    End Sub

    ''' <summary>
    ''' Removes one employee's list row and entries but keeps the document; ValidateDelete then
    ''' skips the per-employee entries check.
    ''' </summary>
    Public Sub DeleteOneRecord(ByVal emplId As Integer)
        InnerDelete(False, emplId)
    End Sub

    Public Overrides Sub Delete(Optional ByVal isFullDelete As Boolean = False)
        InnerDelete(isFullDelete)
    End Sub

    ''' <summary>
    ''' emplId -1 means the whole document. With isDeleteDocument False the header survives and only
    ''' list rows and entries go; Store uses this form, InnerDelete(False, , False), to clear a
    ''' saved document before rewriting it.
    ''' </summary>
    Private Sub InnerDelete(ByVal isFullDelete As Boolean, Optional ByVal emplId As Integer = -1, Optional ByVal isDeleteDocument As Boolean = True)
        ' Validation comes first so that nothing is deleted when a period or entry check throws.
        ValidateDelete(emplId)
        DeleteWGDocsList(emplId)
        If emplId = -1 Then
            If isDeleteDocument Then
                MyBase.Delete(isFullDelete)
            Else
                WGEngine.DeleteTrans(-1)
            End If
        Else
            WGEngine.DeleteTrans(emplId)
        End If
    End Sub

    Private Sub ValidateDelete(ByVal emplId As Integer)
        Dim docTypeName As String = DecodeDocType(DocType, False)
        BOS.CS.CheckWGCalcDate(Me.DocDate, docTypeName)
        ' The per-employee CheckEntriesSingle runs only for whole-document deletion, over the rows
        ' currently held in EmplList.
        If emplId = -1 Then
            For Each emp In EmplList
                Call BOS.CS.CheckEntriesSingle(emp.EmplID)
            Next
        End If
        BOS.CS.CheckWorkingPeriod(Me.DocDate)
    End Sub

    Protected Sub DeleteWGDocsList(Optional ByVal emplId As Integer = -1)
        Using com As SqlCommand = New SqlCommand()
            With com
                .Connection = Me.BOS.Connection
                .CommandType = CommandType.StoredProcedure
                ' The -1 sentinel picks the procedure: asp_deleteOneRowFromWGDocsList with @EmplID
                ' for one employee, asp_deleteWGDocsList for all rows. Both are keyed by this
                ' document's ISN.
                If emplId <> -1 Then
                    .CommandText = "asp_deleteOneRowFromWGDocsList"
                    .Parameters.Add("@EmplID", SqlDbType.Int).Value = emplId
                Else
                    .CommandText = "asp_deleteWGDocsList"
                End If
                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = MyBase.ISN
                .ExecuteNonQuery()
            End With
        End Using

    End Sub

    ''' <summary>
    ''' The base Load reads the header. List rows are read only when EmplList is empty, so calling
    ''' Load on an object that already holds rows adds none.
    ''' </summary>
    Public Overrides Sub Load(ByVal mISN As Guid)
        MyBase.Load(mISN)

        If EmplList.Count = 0 Then
            Using com As New SqlCommand
                With com
                    .Connection = Me.BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_LoadWGDocsList"
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mISN
                    Using r As SqlDataReader = .ExecuteReader
                        With r
                            ' Column ordinals are looked up once, before the loop, rather than for
                            ' every row.
                            Dim index_FEMPLID As Integer = .GetOrdinal("fEMPLID")
                            Dim index_FEMPLNAME As Integer = .GetOrdinal("fEMPLNAME")
                            Dim index_fEMPLCODE As Integer = .GetOrdinal("fEMPLCODE")
                            Dim index_FDEPARTMENT As Integer = .GetOrdinal("fDEPARTMENT")
                            Dim index_FDAYS As Integer = .GetOrdinal("fDAYS")
                            Dim index_FROWNUM As Integer = .GetOrdinal("fROWNUM")

                            While .Read
                                ' The typed getters assume each column is non-NULL; a NULL value
                                ' makes the read throw.
                                Dim rec As New WGAbsencesSpecificationRow(Me)
                                rec.RowNum = r.GetInt16(index_FROWNUM)
                                rec.EmplID = r.GetInt32(index_FEMPLID)
                                rec.EmplName = r.GetString(index_FEMPLNAME)
                                rec.Department = r.GetString(index_FDEPARTMENT)
                                rec.Days = r.GetDecimal(index_FDAYS)
                                rec.EmplCode = r.GetString(index_fEMPLCODE)
                                EmplList.Add(rec)
                            End While
                        End With
                    End Using
                End With
            End Using
        End If
    End Sub

    Public Overrides Sub Store(ByVal sr As StoreRequest)

        ' An empty list is rejected before any cache reload, validation or database write.
        If (EmplList.Count = 0) Then
            Throw New ASException(String.Format(Core.Resources.NamedListIsEpmty, Resources.Resources.WgRepEmployList), "EmplList")
        End If
        RemoveIllegalChars()

        ' In convert mode EmplID is kept as supplied, and the calc-date, working-period and row
        ' validations are all skipped.
        If Not BOS.ConvertMode Then
            BOS.Cache.Employees.ReloadIfNecessary()
            For Each rec As WGAbsencesSpecificationRow In EmplList
                ' The ID is re-derived from the code, so an edited employee code always wins over
                ' an ID loaded earlier.
                rec.EmplID = GetEmployeeIdFromCode(BOS, rec.EmplCode)
            Next

            BOS.CS.CheckWGCalcDate(Me.DocDate, DecodeDocType(DocType, False))
            BOS.CS.CheckWorkingPeriod(Me.DocDate)
            ' The department cache is reloaded just before ValidateList, whose Department
            ' validator looks codes up.
            BOS.Cache.CodeCaptionCache("DEPARTMENTS").ReloadIfNecessary()

            DocumentGridRow.ValidateList(EmplList)
        End If

        If Not StoredInDb Then 'Если документ добавляется
            Dim BenefitInfo As List(Of WGAbsencesSpecificationRow)
            'Проверка наличия пром. приказа
            If BOS.Params.WgUseHRSystem Then
                For Each empl As WGAbsencesSpecificationRow In EmplList
                    ' With the HR system on, every employee must appear in an order dated by
                    ' DocDate; the first missing one aborts with its code.
                    If Not BOS.CS.HasEmployeeInOrderByDate(empl.EmplID, DocDate) Then
                        Throw New ASException(String.Format(Resources.Resources.InOrderNotExist, empl.EmplCode), "EmplList")
                    End If
                Next
            End If
            'Проверка наличия даты увольнения
            If CheckEmployeeDateOnDateOff Then
                If BOS.Params().WgUseHRSystem Then
                    BenefitInfo = BOS.CS.CheckEmplIsWork(Me.DocDate, EmplList)
                Else
                    BenefitInfo = BOS.CS.CheckDateOnDateOff(EmplList)
                End If
                ' Only the counts are compared. For example, 3 rows against 2 returned items means
                ' some employee failed the check, and Store throws.
                If EmplList.Count <> BenefitInfo.Count Then
                    Throw New ASException(Resources.Resources.ConfirmConstFeeHoldPaymentAbsentOp, "EmplList")
                End If
            End If
        End If

        ' Runs for both new and previously stored documents.
        ValidateRepeatedRows()

        ' When ProcessStoreMode returns True nothing below runs, including MyBase.Store.
        If Not ProcessStoreMode(sr) Then

            ' One employee gives that employee's ID; any other count gives -1.
            If EmplList.Count = 1 Then
                EmplIDRespIn = EmplList(0).EmplID
            Else
                EmplIDRespIn = -1
            End If

            If StoredInDb Then
                ' A saved document is rewritten by first deleting its list rows and entries,
                ' keeping the header.
                InnerDelete(False, , False)
            End If

            If EmplList.Count Then
                If Not BOS.ConvertMode Then
                    For Each record As WGAbsencesSpecificationRow In EmplList
                        ' One entry per row carries its Days value, with zeros for the other
                        ' amounts, tagged with this ISN and the header Department; none are added
                        ' in convert mode.
                        WGEngine.AddWGEntriesRow(Me.DocDate, record.EmplID, Me.FeeHoldCode, record.Days, 0, 0, 0, Nothing, Nothing, -1, , , False, ISN, Department, , 0)
                    Next
                End If
            End If
            ' сохраняем документ
            Dim rowNum As Short = 0
            ' rowNum starts at 0 and follows list order. For example, three rows are stored as 0,
            ' 1, 2 whatever their RowNum properties hold.
            For Each rec As WGAbsencesSpecificationRow In EmplList

                Using command = New SqlCommand
                    With command
                        .Connection = Me.BOS.Connection

                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "asp_addWGDocsList"

                        .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = MyBase.ISN
                        .Parameters.Add("@RowNum", SqlDbType.SmallInt).Value = rowNum
                        .Parameters.Add("@EmplID", SqlDbType.Int).Value = rec.EmplID
                        ' Department is sent as NChar(3), and Days as SmallMoney on the next line;
                        ' Hours and the sums are always 0.
                        .Parameters.Add("@Department", SqlDbType.NChar, 3).Value = rec.Department
                        .Parameters.Add("@Days", SqlDbType.SmallMoney).Value = rec.Days
                        .Parameters.Add("@Hours", SqlDbType.Money).Value = 0
                        .Parameters.Add("@Summa", SqlDbType.Money).Value = 0
                        .Parameters.Add("@SummaR", SqlDbType.Money).Value = 0
                        rowNum += 1
                        .ExecuteNonQuery()
                    End With
                End Using
            Next
            ' Transactions are built only after every entry has been added.
            If Not BOS.ConvertMode Then
                WGEngine.WGMakeTransactions()
            End If
            ' The base class saves the header last, after the list and entries exist.
            MyBase.Store(sr)
        End If
    End Sub

    ''' <summary>
    ''' In convert mode codes were never resolved to IDs, so rows are compared by EmplID; otherwise
    ''' trimmed codes are compared, so "001" and "001 " count as the same. The first duplicate found
    ''' throws.
    ''' </summary>
    Protected Overridable Sub ValidateRepeatedRows()
        Dim errorEmplList As String
        If BOS.ConvertMode Then
            For Each rowSource As WGAbsencesSpecificationRow In EmplList
                Dim emplSourceId As Integer = rowSource.EmplID
                For Each rowCompare As WGAbsencesSpecificationRow In EmplList
                    If rowSource IsNot rowCompare AndAlso emplSourceId = rowCompare.EmplID Then
                        errorEmplList = modDocs.GetEmployeeCodeFromEmployeeID(BOS, emplSourceId)
                        Throw New ASException(String.Format(Resources.Resources.ValidEmplList, errorEmplList), "EmplList")
                    End If
                Next
            Next
        Else
            For Each rowSource As WGAbsencesSpecificationRow In EmplList
                Dim tabNumSource As String = rowSource.EmplCode.Trim
                For Each rowCompare As WGAbsencesSpecificationRow In EmplList
                    If rowSource IsNot rowCompare AndAlso tabNumSource = rowCompare.EmplCode.Trim Then
                        errorEmplList = tabNumSource
                        Throw New ASException(String.Format(Resources.Resources.ValidEmplList, errorEmplList), "EmplList")
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copying is not supported; every call throws.
    ''' </summary>
    Friend Overrides Function Clone() As Document
        Throw New ASException(Resources.Resources.NotExistCopyForWGDocs)
    End Function
    Public Overrides Function PrepareToExport() As Core.Exchange.ExchangeBase()

        Dim exi = New Exchange.WGAbsences With {
            .DocumentNumber = Me.DocNum,
            .DocumentDate = Me.DocDate,
            .Comment = Me.Comment,
            .FeeHoldCode = Me.FeeHoldCode,
            .Department = Me.Department,
            .AnalyticGroup1 = Me.AnalyticGroup1,
            .AnalyticGroup2 = Me.AnalyticGroup2,
            .Specification = New List(Of Exchange.WGAbsencesSpecificationRow)()
        }
        ' Each exported row carries only the code, department and days, while EmplID and RowNum
        ' stay behind.
        For Each specificationRow In EmplList
            exi.Specification.Add(New Exchange.WGAbsencesSpecificationRow() With {
                                    .EmployeeCode = specificationRow.EmplCode,
                                    .Department = specificationRow.Department,
                                    .Days = specificationRow.Days
                     })
        Next
        exi.IsDraft = Me.IsDraftOrDeleted
        exi.IsDeleted = Me.IsDeleted
        Return {exi}
    End Function

End Class
