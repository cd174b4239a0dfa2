' Defines two payroll documents. WG_AffirmWages keeps a FeeHold code, a department and a list of
' employee rows with amounts. Its scalar fields travel through the document body via FillBody and
' ParseBody, and its rows are read from WORDERS joined to EMPLOYEES. Store validates the rows,
' clears the old sum rows through a stored procedure, writes one sum entry per employee through
' WGEngine and then calls the base Store. WG_PaymentsFromAccount extends WG_ConstFeeHold and adds
' account, date, prepayment and percent fields to both its body and its export object.
Option Explicit On
Option Infer Off
Imports QuataVik.Core
Imports QuataVik.Core.Business
Imports QuataVik.Core.DBLayer
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Exchange
Imports QuataVik.Core.Exchange
Imports System.Data.SqlClient
Imports QuataVik.Core.Utils
Imports DevExpress.XtraEditors

Partial Public Class WG_AffirmWages
    Inherits Document

    ''' <summary>
    ''' Specification rows: filled by Load, turned into sum entries by Store, and copied by CopyDoc
    ''' and CopyDocForExport.
    ''' </summary>
    Public Property EmplList As List(Of WGAffirmWagesSpecificationRow)
    Public Property FeeHold As String = ""
    Public Property Department As String = ""
    ''' <summary>
    ''' Written to and read from the body and copied by CopyDoc, but CopyDocForExport does not pass
    ''' it on.
    ''' </summary>
    Public Property SetDefault As Boolean = False
    Public bCreateFromRep As Boolean = False

    '**********************************************************
    '*  Создание нового объекта WG_AffirmWages
    '**********************************************************
    Public Sub New(ByVal BOS As BusinessObjectsServer)
        Me.New(BOS, Guid.Empty)
        ' The chained call passes Guid.Empty, so no rows were loaded and replacing the list here
        ' discards nothing.
        EmplList = New List(Of WGAffirmWagesSpecificationRow)()
    End Sub

    '**********************************************************
    '*  Создание объекта wg_AffirmWages и его заполнение, если задан иднтификатор IDoc
    '**********************************************************
    Public Sub New(ByVal BOS As BusinessObjectsServer, ByVal mISN As Guid)
        MyBase.New(BOS, False, "")
        ' The list must exist before Load, because Load checks its Count and adds rows to it;
        ' otherwise Load would fail on a null list.
        EmplList = New List(Of WGAffirmWagesSpecificationRow)()
        If mISN <> Guid.Empty Then
            Load(mISN)
        End If
        ' Runs after Load so that StoredInDb and the draft state describe the loaded document.
        ReloadCaches()
    End Sub

    Private Sub ReloadCaches()
        ' True for unsaved, draft or deleted documents. CheckDBCacheRelevance copies it and is
        ' later passed to ValidateEmployeeCode, and the employee cache is reloaded here only when
        ' it is false, that is, for a stored live document.
        Me.StateNewOrDraftOrDeleted = Not Me.StoredInDb OrElse Me.IsDraftOrDeleted()
        Me.CheckDBCacheRelevance = StateNewOrDraftOrDeleted
        If Not CheckDBCacheRelevance Then
            BOS.Cache.Employees().ReloadIfNecessary()
        End If
    End Sub

    '**********************************************************
    '*  Заполнение тела документа
    '**********************************************************
    Protected Overrides Sub FillBody(ByVal bodyWriter As DocumentBodyWriter)
        ' These keys must match the ones ParseBody reads back.
        CommonFillBody(bodyWriter)
        bodyWriter.WriteString("Department", Department)
        bodyWriter.WriteString("FeeHold", FeeHold)
        bodyWriter.WriteBoolean("SetDefault", SetDefault)
    End Sub

    '**********************************************************
    '*  Чтение тела документа
    '**********************************************************
    Protected Overrides Sub ParseBody(ByVal bodyReader As DocumentBodyReader)
        CommonParseBody(bodyReader)
        With bodyReader
            Department = .GetString("Department")
            FeeHold = .GetString("FeeHold")
            SetDefault = .GetBoolean("SetDefault")
        End With
    End Sub

    Public Overrides Sub Load(ByVal mISN As Guid)
        MyBase.Load(mISN)

        ' Rows are queried only when the list is empty, so loading into an object that already has
        ' rows keeps them instead of appending duplicates.
        If EmplList.Count = 0 Then
            Using sqlCmd As New SqlClient.SqlCommand()
                sqlCmd.Connection = BOS.Connection()
                sqlCmd.CommandText = "SELECT W.fFEEHOLD, E.fEMPLCODE, E.fCAPTION, W.fSUMMA, W.fDEFAULT " _
                    & " FROM WORDERS AS W INNER JOIN EMPLOYEES AS E ON E.fEMPLID = W.fEMPLID " _
                    & " WHERE W.fISN = @ISN "
                With sqlCmd.Parameters
                    ' Uses the ISN property as it stands after the base Load call, not the mISN
                    ' argument.
                    .Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                End With
                Using rd As SqlDataReader = sqlCmd.ExecuteReader()
                    With rd
                        ' Ordinals are resolved once before the loop. Because the typed getters
                        ' are used, a NULL in any of these columns makes the read throw. EmplID is
                        ' not filled here.
                        Dim ColLocEmplCode As Integer = .GetOrdinal("fEMPLCODE")
                        Dim ColLocCaption As Integer = .GetOrdinal("fCAPTION")
                        Dim ColLocSumma As Integer = .GetOrdinal("fSUMMA")
                        Dim ColLocDefault As Integer = .GetOrdinal("fDEFAULT")
                        While .Read()
                            Dim EmplListRow As New WGAffirmWagesSpecificationRow(Me)
                            EmplListRow.EmplCode = .GetString(ColLocEmplCode)
                            EmplListRow.EmplName = .GetString(ColLocCaption)
                            EmplListRow.Summa = .GetDecimal(ColLocSumma)
                            EmplListRow.IsDefault = .GetBoolean(ColLocDefault)
                            EmplList.Add(EmplListRow)
                        End While
                    End With
                End Using
            End Using
        End If

    End Sub

    Public Overrides Sub Store(ByVal sr As StoreRequest)
        RemoveIllegalChars()
        DecodeDocType(DocType, False)
        Dim wDate As Date? = BOS.CS().WGCalcDate
        ' The working-period check on DocDate runs only when CheckDates is set.
        If Me.CheckDates Then
            BOS.CS().CheckWorkingPeriod(DocDate, True, "Date")
        End If
        ' An empty employee list is accepted only when a draft is being stored.
        If Not sr.MakeDraft AndAlso EmplList.Count = 0 Then
            Throw New ASException(String.Format(QuataVik.Core.Resources.NamedListIsEpmty, Resources.Resources.WgRepEmployList), "EmplList")
        End If

        RemoveIllegalChars()

        BOS.Cache.Employees.ReloadIfNecessary()
        If Not BOS.ConvertMode Then
            ' Outside convert mode, each EmplID is re-resolved from its code. In convert mode the
            ' IDs are taken as they are, which is why ValidateRepeatedRows compares IDs in that
            ' mode.
            For Each specRow As WGAffirmWagesSpecificationRow In EmplList
                specRow.EmplID = GetEmployeeIdFromCode(BOS, specRow.EmplCode, Nothing, False)
            Next
        End If
        ' Row checks go through DocumentGridRow.ValidateList. The validators registered in the row
        ' class's shared constructor cover EmplCode and Summa.
        DocumentGridRow.ValidateList(EmplList, Nothing, False)

        ' This check comes after the draft exemption, so a blank or whitespace FeeHold stops
        ' drafts as well.
        If String.IsNullOrWhiteSpace(FeeHold) Then
            Throw New ASException(String.Format(QuataVik.Core.Resources.FieldIsEmpty, QuataVik.Core.Resources.Employee), "FeeHoldCode")
        End If

        ' When ProcessStoreMode returns True, no sum rows are deleted or written and the base
        ' Store is not called from here.
        If ProcessStoreMode(sr) Then Return

        ' Calling InnerDelete with IsDeleteDocument False runs only the sum-row stored procedure
        ' and leaves the document record in place.
        If Me.StoredInDb Then
            'Удаление суммовой части документа
            InnerDelete(False, False)
        End If

        'Начисления по выбранным сотрудникам
        ' After validating noone can change a code here without the check by ID
        ValidateRepeatedRows()
        ' With exactly one row the responsible employee is that row's ID, for example 57. With
        ' several rows, or with none (reachable only for drafts), it is -1.
        If EmplList.Count = 1 Then
            EmplIDRespIn = EmplList(0).EmplID
        Else
            EmplIDRespIn = -1
        End If
        ' Each call uses the same document ISN, DocDate and FeeHold with that row's amount and
        ' default flag. The base Store runs only after all sums are written.
        For Each EmplRow As WGAffirmWagesSpecificationRow In Me.EmplList
            'Добавляем сумму сотрудника по заданному начислению/удержанию
            WGEngine.HRAddOrderSumms(Me.ISN, EmplRow.EmplID, DocDate, FeeHold, EmplRow.Summa, EmplRow.IsDefault)
        Next

        'Сохраняем собственно документ
        MyBase.Store(sr)

    End Sub

    ''' <summary>
    ''' Compares every pair of rows and uses reference inequality to skip a row against itself. In
    ''' convert mode it compares IDs and looks up the code only for the message. Otherwise it
    ''' compares trimmed codes, so "A1 " and "A1" count as duplicates.
    ''' </summary>
    Protected Overridable Sub ValidateRepeatedRows()
        'Проверяем дублирование строк. В коде изменять запрещено. Надо искать по ID
        Dim code As String
        If BOS.ConvertMode Then
            For Each row As WGAffirmWagesSpecificationRow In EmplList
                Dim id As Integer = row.EmplID
                For Each otherRow As WGAffirmWagesSpecificationRow In EmplList
                    If row IsNot otherRow AndAlso _
                       id = otherRow.EmplID Then
                        code = GetEmployeeCodeFromId(BOS, id, Nothing, False)
                        Throw New ASException( _
                                String.Format(Resources.Resources.ValidEmplList, code), _
                                "EmplList")
                    End If
                Next
            Next
        Else
            For Each row As WGAffirmWagesSpecificationRow In EmplList
                code = row.EmplCode.Trim()
                For Each otherRow As WGAffirmWagesSpecificationRow In EmplList
                    If row IsNot otherRow AndAlso _
                       code = otherRow.EmplCode.Trim() Then
                        Throw New ASException( _
                            String.Format(Resources.Resources.ValidEmplList, code), _
                            "EmplList")
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' A full delete first removes the sum rows and then deletes the document through the base
    ''' class.
    ''' </summary>
    Public Overrides Sub Delete(Optional ByVal IsFullDelete As Boolean = False)
        InnerDelete(IsFullDelete, True)
    End Sub

    ''' <summary>
    ''' The stored procedure receives only the document ISN. IsDeleteDocument decides whether the
    ''' base Delete follows, and Store passes False.
    ''' </summary>
    Private Sub InnerDelete(Optional ByVal IsFullDelete As Boolean = False, Optional ByVal IsDeleteDocument As Boolean = True)
        DecodeDocType(DocType, False)
        'Удаление суммовой части документа
        Using sqlCmd As New SqlClient.SqlCommand()
            sqlCmd.Connection = BOS.Connection()
            sqlCmd.CommandType = CommandType.StoredProcedure
            With sqlCmd.Parameters
                .Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                .Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
            End With
            sqlCmd.CommandText = "asp_deleteDocWOrder"
            sqlCmd.ExecuteNonQuery()
            Dim RowCount As Integer = CInt(sqlCmd.Parameters("@RowCount").Value)
        End Using
        If IsDeleteDocument Then
            MyBase.Delete(IsFullDelete)
        End If
    End Sub

    Friend Overrides Function Clone() As Document
        ' The clone starts as a new, unloaded document. CopyDoc sets the fields listed there,
        ' which do not include ISN or DocNum.
        Dim wga As New WG_AffirmWages(BOS)
        CopyDoc(wga)
        Return wga
    End Function

    Protected Sub CopyDoc(ByVal clonedDoc As WG_AffirmWages)
        With clonedDoc
            .DocDate = DocDate
            .Comment = Comment
            .Department = Department
            .FeeHold = FeeHold
            .SetDefault = SetDefault
            For Each row As WGAffirmWagesSpecificationRow In EmplList
                ' Each copied row is created with the clone as its owner and filled by row.Clone,
                ' so the clone's list shares no row objects with the source.
                Dim cloneRow As New WGAffirmWagesSpecificationRow(clonedDoc)
                row.Clone(cloneRow)
                clonedDoc.EmplList.Add(cloneRow)
            Next
            ' Copied as it is. Store recomputes it from the row count anyway.
            .EmplIDRespIn = EmplIDRespIn
        End With
    End Sub

    Public Overrides Function PrepareToExport() As ExchangeBase()
        Dim expDoc As New WGAffirmWages()
        CopyDocForExport(expDoc)
        Return New ExchangeBase() {expDoc}
    End Function

    ''' <summary>
    ''' Each exported row carries only code, amount and default flag. EmplName, EmplID and
    ''' SetDefault are not exported.
    ''' </summary>
    Protected Sub CopyDocForExport(ByVal WGAffirmWagesDoc As WGAffirmWages)
        With WGAffirmWagesDoc
            .DocumentNumber = DocNum
            .DocumentDate = DocDate

            .Comment = Comment
            .Department = Department
            .FeeHold = FeeHold

            .Specification = New List(Of Exchange.WGAffirmWagesSpecificationRow)()
            Dim corrAccRow As Exchange.WGAffirmWagesSpecificationRow
            For Each srcRow As WGAffirmWagesSpecificationRow In EmplList
                corrAccRow = New Exchange.WGAffirmWagesSpecificationRow()
                corrAccRow.EmployeeCode = srcRow.EmplCode
                corrAccRow.Amount = srcRow.Summa
                corrAccRow.IsDefault = srcRow.IsDefault
                .Specification.Add(corrAccRow)
            Next srcRow

            ' IsDraft comes from IsDraftOrDeleted, so a deleted document is also exported as a
            ' draft.
            .IsDraft = Me.IsDraftOrDeleted()
            .IsDeleted = Me.IsDeleted()
        End With
    End Sub

    Partial Public Class WGAffirmWagesSpecificationRow
        Inherits DocumentGridRow


        Private _emplCode As String = String.Empty
        <DocumentGridColumn("EmplCode")>
        Public Property EmplCode() As String
            Get
                Return _emplCode
            End Get
            Set(ByVal value As String)
                ' The force-validation bit is reset only when the value actually changes, and
                ' assigning the same code leaves it alone. Summa's setter follows the same rule.
                If _emplCode <> value Then
                    ResetForceValidationBit("EmplCode")
                    _emplCode = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Set by Store from the code outside convert mode. Load does not fill it.
        ''' </summary>
        <DocumentGridColumn("EmplID")>
        Public Property EmplID() As Integer

        <DocumentGridColumn("EmplName")>
        Public Property EmplName() As String = ""

        Private _summa As Decimal
        <DocumentGridColumn("Summa")>
        Public Property Summa() As Decimal
            Get
                Return _summa
            End Get
            Set(ByVal value As Decimal)
                If _summa <> value Then
                    ResetForceValidationBit("Summa")
                    _summa = value
                End If
            End Set
        End Property

        <DocumentGridColumn("IsDefault")>
        Public Property IsDefault() As Boolean = False

        Public Property RowNum As Short

        Public Sub New(ByVal po As PersistableObject)
            MyBase.New(po)
        End Sub

        ''' <summary>
        ''' The cache lookup runs only when the empty-string check has not already recorded a
        ''' critical error, so a blank code is never looked up.
        ''' </summary>
        Private Shared Sub ValidateTabNum(ByVal row As WGAffirmWagesSpecificationRow, ByVal info As DXErrorProvider.ErrorInfo)
            PropertyValidators.EmptyStringValidate(row.EmplCode, info, Resources.Resources.TabelNum)
            If info.ErrorType <> DXErrorProvider.ErrorType.Critical Then
                PropertyValidator.ValidateEmployeeCode(row.PO.BOSBase, row.EmplCode, info, row.PO.CheckDBCacheRelevance)
            End If
        End Sub

        Private Shared Sub ValidateSumma(ByVal row As WGAffirmWagesSpecificationRow, ByVal info As DXErrorProvider.ErrorInfo)
            PropertyValidators.PositiveValidate(row.Summa, info, QuataVik.Core.Resources.Summa)
        End Sub

        ''' <summary>
        ''' Runs once for the type before its first use. It maps the column names to validators, and
        ''' each lambda casts the generic row back to this class.
        ''' </summary>
        Shared Sub New()
            DocumentGridRow.RegisterPropertyValidators(GetType(WGAffirmWagesSpecificationRow), True, New Dictionary(Of String, System.Action(Of DocumentGridRow, DXErrorProvider.ErrorInfo))() From _
            { _
                {"EmplCode", Sub(row, info) ValidateTabNum(CType(row, WGAffirmWagesSpecificationRow), info)}, _
                {"Summa", Sub(row, info) ValidateSumma(CType(row, WGAffirmWagesSpecificationRow), info)} _
            })
        End Sub
    End Class
End Class

''' <summary>
''' Класс документа "Выплаты сотрудникам со счета"
''' </summary>
Partial Public Class WG_PaymentsFromAccount
    Inherits WG_ConstFeeHold


    '**********************************************************
    '*  PROPERTIES
    '**********************************************************

    Public Property PrePaymentFeeHoldCode As String

    Public Property PrePaymentSumma As Decimal = 0

    Public Property Percent As Decimal = 0

    '**********************************************************
    '*  Создание нового объекта WG_PaymentsFromAccount
    '**********************************************************
    Public Sub New(ByVal bos As BusinessObjectsServer)
        Me.New(bos, Guid.Empty)
    End Sub

    '**********************************************************
    '*  Создание объекта WG_PaymentsFromAccount и его заполнение, если задан иднтификатор IDoc
    '**********************************************************
    Public Sub New(ByVal bos As BusinessObjectsServer, ByVal isn As Guid)
        ' The base is built from bos alone. Loading by isn happens here, before ReloadCaches.
        MyBase.New(bos)
        If isn <> Guid.Empty Then
            Load(isn)
        End If
        ReloadCaches()
    End Sub

    '**********************************************************
    '*  Заполнение тела документа
    '**********************************************************
    Protected Overrides Sub FillBody(ByVal bodyWriter As DocumentBodyWriter)
        ' Base fields are written first. SettlementAccount is stored under the key "Account",
        ' which ParseBody reads back under the same key.
        MyBase.FillBody(bodyWriter)
        bodyWriter.WriteString("Account", SettlementAccount)
        bodyWriter.WriteDate("CalcDate", CalcDate)
        bodyWriter.WriteDate("TransDate", TransDate)
        bodyWriter.WriteString("CorrSyntAcc", CorrSyntAcc)
        bodyWriter.WriteString("PrePaySyntAcc", PrePaySyntAcc)
        bodyWriter.WriteString("PaymentType", PaymentType)
        bodyWriter.WriteString("PrePaymentFeeHoldCode", PrePaymentFeeHoldCode)
        bodyWriter.WriteDecimal("PrePaymentSumma", PrePaymentSumma)
        bodyWriter.WriteDecimal("Percent", Percent)
    End Sub

    '**********************************************************
    '*  Чтение тела документа
    '**********************************************************
    Protected Overrides Sub ParseBody(ByVal bodyReader As DocumentBodyReader)
        MyBase.ParseBody(bodyReader)

        With bodyReader
            SettlementAccount = .GetString("Account")
            CalcDate = .GetDate("CalcDate")
            TransDate = .GetDate("TransDate")
            CorrSyntAcc = .GetString("CorrSyntAcc")
            PrePaySyntAcc = .GetString("PrePaySyntAcc")
            PaymentType = .GetString("PaymentType")
            PrePaymentFeeHoldCode = .GetString("PrePaymentFeeHoldCode")
            PrePaymentSumma = .GetDecimal("PrePaymentSumma")
            Percent = .GetDecimal("Percent")
        End With
    End Sub

    Public Overrides Function PrepareToExport() As ExchangeBase()
        Dim expDoc As New WGPaymentsFromAcc()
        ' Common fields are filled by CopyDocForExport before the account-specific fields below.
        CopyDocForExport(expDoc)
        With expDoc
            .SettlementAccount = Me.SettlementAccount
            ' CalcDate is nullable and is copied only when set, so otherwise the export object
            ' keeps its own default. TransDate is assigned directly.
            If Me.CalcDate IsNot Nothing Then .CalcDate = CDate(Me.CalcDate)
            .TransDate = Me.TransDate
            .CorrSyntAcc = Me.CorrSyntAcc
            .PrePaySyntAcc = Me.PrePaySyntAcc
            .PaymentType = Me.PaymentType
            .PrePaymentAmount = Me.PrePaymentSumma
            .PrePaymentFeeHoldCode = PrePaymentFeeHoldCode
            .Percent = Me.Percent

            ' True only when the entry state is SystemGenerated_Processed.
            .DocHasSystemEntries = Me.EntryState = EntryStates.SystemGenerated_Processed
            .ManualEntriesList = Me.GetManualEntriesList()
        End With

        Return New WGPaymentsFromAcc() {expDoc}
    End Function

End Class
