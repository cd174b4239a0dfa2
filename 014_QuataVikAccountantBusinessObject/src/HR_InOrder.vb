' Represents an HR order document for one employee, carrying a department code, a position code, a
' hiring date and a list of fee and hold rows, and stores it both as a serialized document body
' and as rows in the HR history tables. FillBody and ParseBody move the scalar fields through the
' document body, while Load reads the fee rows back from the WORDERS table keyed by the document
' ISN. Store validates the employee and then calls SaveDocument, which either rewrites the rows of
' an already posted order through UpdateHRDocRows or adds new change orders through WGEngine on
' first posting. Where hiring differs from other order types, the code branches on DocType.
Imports QuataVik.Accountant.BusinessObjects.Exchange
Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Core

''' <summary>
''' The dismissal and transfer orders inherit Store, Load, CopyDoc and CopyDocForExport from here,
''' so changes to these also change how those orders behave.
''' </summary>
Public Class HR_InOrder
    Inherits Document

    ''' <summary>
    ''' Взимани такси на служителя
    ''' </summary>
    Private mEmplFeesHolds As List(Of Employee.EmplFeeHold)

    'Код на служителя
    Private _EmplCode As String
    ''' <summary>
    ''' Store resolves this code to EmplIDRespIn before any write, and rejects a blank code or one
    ''' not found in the employee cache.
    ''' </summary>
    Public Property EmplCode() As String
        Get
            Return _EmplCode
        End Get
        Set(ByVal value As String)
            _EmplCode = value
        End Set
    End Property
    'Код на звено
    Private _Department As String
    Public Property Department() As String
        Get
            Return _Department
        End Get
        Set(ByVal value As String)
            _Department = value
        End Set
    End Property
    ''' <summary>
    ''' Display text kept beside the department code; it travels only in the document body and is
    ''' never passed to the history procedures or the export.
    ''' </summary>
    Public Property DepartmentCaption As String

    'Длъжност
    Private _Position As String
    Public Property Position() As String
        Get
            Return _Position
        End Get
        Set(ByVal value As String)
            _Position = value
        End Set
    End Property
    Public Property PositionCaption As String

    Private _DateOn As Date
    ''' <summary>
    ''' Hiring date; it is serialized and used to date rows only when DocType is HR_InOrderDoc.
    ''' </summary>
    Public Property DateOn() As Date
        Get
            Return _DateOn
        End Get
        Set(ByVal value As Date)
            _DateOn = value
        End Set
    End Property

    ''' <summary>
    ''' The date the order's rows are written with. DateOn is kept in the body only for hiring
    ''' orders, so other order types date their rows with DocDate.
    ''' </summary>
    Private ReadOnly Property OrderDate() As Date
        Get
            ' For example, a hiring order with DocDate D1 and DateOn D2 writes its rows dated D2,
            ' while a transfer order holding the same two values writes them dated D1.
            Return If(DocType = DocumentType.HR_InOrderDoc, DateOn, DocDate)
        End Get
    End Property

    Public Sub New(ByVal BOS As BusinessObjectsServer, Optional ByVal ETLExportState As String = "")
        ' Delegates with Guid.Empty, so nothing is loaded and the result is a fresh, unsaved
        ' document.
        Me.New(BOS, Guid.Empty, ETLExportState)
        mEmplFeesHolds = New List(Of Employee.EmplFeeHold)
    End Sub

    Public Sub New(ByVal BOS As BusinessObjectsServer, mISN As Guid, Optional ByVal ETLExportState As String = "")
        ' Defaults are set before Load so that a loaded document overwrites them, and an unloaded
        ' one holds empty strings rather than Nothing for its codes and captions.
        MyBase.New(BOS, False, ETLExportState)
        EmplCode = ""
        Department = ""
        DepartmentCaption = ""
        Position = ""
        PositionCaption = ""
        mEmplFeesHolds = New List(Of Employee.EmplFeeHold)

        If mISN <> Guid.Empty Then
            Load(mISN)
        End If
    End Sub

    Public ReadOnly Property EmplFeesHolds() As List(Of Employee.EmplFeeHold)
        Get
            Return mEmplFeesHolds
        End Get
    End Property

    Protected Overrides Sub FillBody(ByVal bodyWriter As DocumentBodyWriter)
        ' The keys written here must match those read in ParseBody; DateOn is written only for
        ' hiring orders, so other types carry no DateOn entry.
        CommonFillBody(bodyWriter)
        With bodyWriter
            .WriteString("Department", Department)
            .WriteString("Position", Position)
            If DocType = DocumentType.HR_InOrderDoc Then .WriteDate("DateOn", DateOn)
            .WriteString("PositionCaption", PositionCaption)
            .WriteString("DepartmentCaption", DepartmentCaption)
        End With

    End Sub

    Protected Overrides Sub ParseBody(ByVal bodyReader As DocumentBodyReader)
        CommonParseBody(bodyReader)
        With bodyReader
            Department = .GetString("Department")
            Position = .GetString("Position")
            ' The .Value call assumes the entry is present, which FillBody ensures by writing
            ' DateOn for every hiring order.
            If DocType = DocumentType.HR_InOrderDoc Then DateOn = .GetDate("DateOn").Value
            PositionCaption = .GetString("PositionCaption")
            DepartmentCaption = .GetString("DepartmentCaption")
        End With
    End Sub

    Protected Overrides Sub GettingIdentifiersFromCodes()
        ' Resolves the employee ID that SaveDocument uses for the lock and for every history
        ' write.
        EmplIDRespIn = GetEmployeeIDFromEmployeeCode(BOS, EmplCode, Nothing)
    End Sub

    Protected Overrides Sub GettingCodesFromIdentifiers()
        EmplCode = GetEmployeeCodeFromEmployeeID(BOS, EmplIDRespIn, Nothing)
    End Sub

    Public Overrides Sub Load(ByVal mISN As System.Guid)
        ' The query below binds the ISN property after the base load, not the mISN argument.
        MyBase.Load(mISN)
        ' This guard keeps a repeated Load from appending the same fee rows a second time, and
        ' leaves a list that already holds rows untouched.
        If mEmplFeesHolds.Count = 0 Then
            Using Command As New SqlCommand()
                Command.Connection = BOS.Connection
                ' Joins each WORDERS row of this document to its WFEESHOLDS entry by code to get
                ' the caption; the inner join drops any row whose fee code has no WFEESHOLDS
                ' entry.
                Command.CommandText = "SELECT W.fFEEHOLD, F.fCAPTION, W.fSUMMA, W.fDEFAULT " & _
                 " FROM WFEESHOLDS AS F " & _
                 "    INNER JOIN WORDERS AS W ON F.fCODE = W.fFEEHOLD " & _
                 " WHERE W.fISN = @ISN "
                With Command
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN


                    Using Reader As SqlDataReader = .ExecuteReader()
                        With Reader
                            ' Ordinals are looked up once, outside the loop; the typed getters
                            ' throw on database NULL, so each of these four columns must hold a
                            ' value.
                            Dim CodeIndex As Integer = .GetOrdinal("fFEEHOLD")
                            Dim CaptionIndex As Integer = .GetOrdinal("fCAPTION")
                            Dim SummaIndex As Integer = .GetOrdinal("fSUMMA")
                            Dim IsDefaultIndex As Integer = .GetOrdinal("fDEFAULT")
                            Do While .Read
                                ' Each row becomes a fee hold owned by this document, added in the
                                ' order the reader returns it.
                                Dim FeesHold As New Employee.EmplFeeHold(Me)

                                FeesHold.Code = .GetString(CodeIndex)
                                FeesHold.Caption = .GetString(CaptionIndex)
                                FeesHold.Summa = .GetDecimal(SummaIndex)
                                FeesHold.IsDefault = .GetBoolean(IsDefaultIndex)

                                mEmplFeesHolds.Add(FeesHold)
                            Loop
                        End With
                    End Using
                End With
            End Using
        End If

    End Sub

    Public Overrides Sub Store(ByVal sr As StoreRequest)
        ' The steps run in a fixed order: clean the text and decode the type, check the working
        ' period, resolve the employee ID, validate the fee rows, verify the employee, then write.
        ' Any exception along the way stops the store before SaveDocument runs.
        RemoveIllegalChars()
        DecodeDocType(DocType, False)

        ' The working-period check applies only when CheckDates is set, whereas Delete always
        ' performs it.
        If CheckDates Then
            BOS.CS.CheckWorkingPeriod(DocDate, True, "Date")
        End If

        'call the update of the codes
        GettingIdentifiersFromCodes()

        DocumentGridRow.ValidateList(Of Employee.EmplFeeHold)(EmplFeesHolds, Nothing, Nothing)

        If String.IsNullOrWhiteSpace(EmplCode) Then
            Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, Core.Resources.Employee), "EmplCode")
        End If

        ' A Nothing result from the cache means the code is unknown, and the store is refused
        ' before any lock is taken.
        If BOS.Cache.Employees.GetEmployeeByCode(EmplCode, True) Is Nothing Then
            Throw New ASException(String.Format(Resources.Resources.EmployeeNotExist, EmplCode), "EmplCode")
        End If
        ' When ProcessStoreMode handles the request, neither call runs; otherwise the history rows
        ' are written before the base Store.
        If Not ProcessStoreMode(sr) Then
            SaveDocument(sr)
            MyBase.Store(sr)
        End If
    End Sub

    ''' <summary>
    ''' Requests an exclusive, transaction-owned application lock keyed by the employee ID before
    ''' touching any rows. A document that is already stored and live is edited by deleting and
    ''' re-adding its fee rows and then refreshing the history through UpdateHRDocRows. Otherwise,
    ''' unless a draft is requested, change orders and fee rows are added and the employee's current
    ''' state is refreshed. A draft of a new document writes nothing here.
    ''' </summary>
    Protected Overridable Sub SaveDocument(ByVal sr As StoreRequest)
        'when the documentation check start the Lock
        BOS.AppLock("Employee", EmplIDRespIn.ToString(), String.Format(Resources.Resources.EmployeeResourceLocked, EmplCode), "Exclusive", "Transaction", 0, "public")
        'When the editing document by Document page is doing a changes
        If StoredInDb AndAlso Not IsDraftOrDeleted Then
            'Deleting the existing data of WORDERS table or another 
            'Brings to correct storing into tables
            Using comm As New SqlCommand()
                ' Removes this document's existing WORDERS rows so the loop below can re-add the
                ' current list without leaving stale or duplicate rows.
                With comm
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                    .CommandText = "asp_deleteDocWOrder"
                    .ExecuteNonQuery()
                End With
            End Using

            'inserts the EmplFeesHolds tables
            If mEmplFeesHolds.Count > 0 Then
                For Each FeesHold As Employee.EmplFeeHold In mEmplFeesHolds
                    ' Every fee row is dated with OrderDate, so a hiring order's fees follow
                    ' DateOn and the fees of other order types follow DocDate.
                    WGEngine.HRAddOrderSumms(ISN, EmplIDRespIn, OrderDate, FeesHold.Code, FeesHold.Summa, FeesHold.IsDefault)
                Next
            End If

            UpdateHRDocRows()
        Else
            ' On first posting, a blank department or position means that part is not changed, so
            ' no change order is added for it.
            If Not sr.MakeDraft Then
                If Not String.IsNullOrWhiteSpace(Department) Then
                    WGEngine.HRAddDepChangeOrder(ISN, EmplIDRespIn, OrderDate, DocNum, Department)
                End If

                If Not String.IsNullOrWhiteSpace(Position) Then
                    WGEngine.HRAddPositionChangeOrder(ISN, EmplIDRespIn, OrderDate, DocNum, Position)
                End If

                'insert the EmplFeesHolds tables
                If mEmplFeesHolds.Count > 0 Then
                    For Each FeesHold As Employee.EmplFeeHold In mEmplFeesHolds
                        WGEngine.HRAddOrderSumms(ISN, EmplIDRespIn, OrderDate, FeesHold.Code, FeesHold.Summa, FeesHold.IsDefault)
                    Next
                End If

                ' A hiring order also records its department, number and DateOn as the employee's
                ' current state; a transfer refreshes the current department only when it names
                ' one.
                If DocType = DocumentType.HR_InOrderDoc Then
                    WGEngine.UpdateEmplCurrentDepAnddateOn(EmplIDRespIn, Department, DocNum, DateOn)
                ElseIf DocType = DocumentType.HR_TransferOrderDoc AndAlso Not String.IsNullOrWhiteSpace(Department) Then
                    WGEngine.UpdateEmplCurrentDep(EmplIDRespIn)
                End If

                ' Recomputes the current position only when this order sets one.
                If Not String.IsNullOrWhiteSpace(Position) Then
                    WGEngine.UpdateEmplCurrentPos(EmplIDRespIn)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' updating the data into HRDocRows table
    ''' </summary>
    Private Sub UpdateHRDocRows()
        ' For position and then department, an order that still names a value updates its history
        ' row for this ISN, and one whose value has been cleared deletes that row. A single
        ' command object is reused for all of these calls, so its parameters are cleared before
        ' each procedure.
        Using Command As New SqlCommand()
            With Command
                .Connection = BOS.Connection
                .CommandType = CommandType.StoredProcedure
                If Not String.IsNullOrWhiteSpace(Position) Then
                    .Parameters.Clear()
                    .CommandText = "asp_updateWEmplPositionHI"
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                    .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplIDRespIn
                    ' SmallDateTime parameter, so the order date must lie within the SQL Server
                    ' smalldatetime range.
                    .Parameters.Add("@ORDERDATE", SqlDbType.SmallDateTime).Value = OrderDate
                    .Parameters.Add("@ORDERNUM", SqlDbType.NVarChar, 16).Value = DocNum
                    ' Codes are sent as fixed three-character NChar values, and the order number
                    ' as an NVarChar of up to 16 characters.
                    .Parameters.Add("@POSITION", SqlDbType.NChar, 3).Value = Position
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                    .ExecuteNonQuery()
                Else
                    .CommandText = "asp_deleteWEmplPositionHI"
                    .Parameters.Clear()
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                    .ExecuteNonQuery()
                End If

                If Not String.IsNullOrWhiteSpace(Department) Then
                    .Parameters.Clear()
                    .CommandText = "asp_updateWEmplDepHI"
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                    .Parameters.Add("@ORDERDATE", SqlDbType.SmallDateTime).Value = OrderDate
                    .Parameters.Add("@ORDERNUM", SqlDbType.NVarChar, 16).Value = DocNum
                    .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplIDRespIn
                    .Parameters.Add("@DEPARTMENT", SqlDbType.NChar, 3).Value = Department
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                    .ExecuteNonQuery()
                Else
                    .CommandText = "asp_deleteWEmplDepHI"
                    .Parameters.Clear()
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                    .ExecuteNonQuery()
                End If
            End With
        End Using
        ' This runs after both procedures so that the current values reflect the updated history;
        ' hiring orders also reset the current hiring date to DateOn.
        WGEngine.UpdateEmplCurrentPos(EmplIDRespIn)
        If DocType = DocumentType.HR_InOrderDoc Then
            WGEngine.UpdateEmplCurrentDepAnddateOn(EmplIDRespIn, Department, DocNum, DateOn)
        Else
            WGEngine.UpdateEmplCurrentDep(EmplIDRespIn)
        End If

    End Sub

    Public Overrides Sub Delete(Optional ByVal IsFullDelete As Boolean = False)
        DecodeDocType(DocType, False)

        ' Unlike Store, this checks the working period of DocDate on every call, and an order
        ' whose date fails the check is not deleted.
        BOS.CS.CheckWorkingPeriod(DocDate, True, "Date")
        MyBase.Delete(IsFullDelete)
    End Sub

    Friend Overrides Function Clone() As Document
        ' Creates a fresh, unsaved document and fills it through CopyDoc.
        Dim ClonedDoc As New HR_InOrder(BOS)
        CopyDoc(ClonedDoc)
        Return ClonedDoc
    End Function

    Protected Sub CopyDoc(ByVal clonedDoc As HR_InOrder)
        clonedDoc.DocDate = DocDate
        clonedDoc.Comment = Comment
        clonedDoc.Department = Department
        clonedDoc.Position = Position
        clonedDoc.DateOn = DateOn
        clonedDoc.EmplIDRespIn = EmplIDRespIn
        clonedDoc.EmplCode = EmplCode
        ' Each fee row is copied into a new instance bound to the cloned document, so adding or
        ' removing rows in the copy leaves this list unchanged.
        For Each FeeHold As Employee.EmplFeeHold In EmplFeesHolds
            Dim clonedFeeHold As New Employee.EmplFeeHold(clonedDoc)
            FeeHold.Clone(clonedFeeHold)
            clonedDoc.EmplFeesHolds.Add(clonedFeeHold)
        Next
    End Sub

    ''' <summary>
    ''' Returns a one-element array holding the exchange form filled by CopyDocForExport; the
    ''' subclasses pass their own exchange types to the same helper.
    ''' </summary>
    Public Overrides Function PrepareToExport() As Core.Exchange.ExchangeBase()
        Dim VacDoc As New HRInOrder()
        CopyDocForExport(VacDoc)
        Return New Core.Exchange.ExchangeBase() {VacDoc}
    End Function

    Protected Sub CopyDocForExport(ByVal VacDocInner As HRInOrder)
        With VacDocInner
            .DocumentNumber = DocNum
            .DocumentDate = DocDate
            .Comment = Comment
            .EmployeeCode = EmplCode
            .Department = Department
            .Position = Position
            .DateOn = DateOn

            .Specification = New List(Of EmployeeFeeHold)
            For Each FeeHold As Employee.EmplFeeHold In EmplFeesHolds
                Dim clonedFeeHold As New EmployeeFeeHold()

                ' This follows the same rule as OrderDate, so exported fee rows carry the same
                ' date as the rows written to the database.
                If DocType = DocumentType.HR_InOrderDoc Then
                    clonedFeeHold.OrderDate = DateOn
                Else
                    clonedFeeHold.OrderDate = DocDate
                End If

                clonedFeeHold.Code = FeeHold.Code
                clonedFeeHold.Caption = FeeHold.Caption
                clonedFeeHold.Summa = FeeHold.Summa
                clonedFeeHold.IsDefault = FeeHold.IsDefault

                .Specification.Add(clonedFeeHold)
            Next
            .IsDraft = IsDraftOrDeleted
            .IsDeleted = IsDeleted
        End With
    End Sub

End Class
