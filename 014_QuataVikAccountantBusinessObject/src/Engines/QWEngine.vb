' Records material quantity movements by department and employee in QWHI and keeps party rows in
' QWPARTIES, all tied to one base document fixed at construction. Incomes insert rows with fDBCR
' true; expenses take party rows chosen automatically by expense method, or from the list set
' through qwExpSelectedPartiesList, and insert them with fDBCR false. Every balance is SUM(fQTY)
' with expense rows negated. Each insert passes the running mTransNum as @Trans, so Initialize
' restarts numbering at 1. DeleteTrans refuses when removing the document would leave a balance
' negative, then deletes its rows.
Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core

Namespace Engines
Public Class QWEngine

    #Region " Fields "

    ''' <summary>
    ''' Source of the connection, the caches and the common services; every command in this class is
    ''' opened on BOS.Connection and every lookup goes through BOS.Cache or BOS.CS().
    ''' </summary>
    Protected BOS As BusinessObjectsServer

    'Max index of array mQWHI_Array()
    Dim mRowsUB As Integer

    'Work variables used in AddInternalQWTrans, AddExternalQWTrans, SaveQWHITrans
    Dim mTransNum As Short
    ''' <summary>
    ''' Document whose ISN, date, order number, number and comment are written into every QWHI row,
    ''' and whose ISN scopes the deletes, updates and checks; only the constructor assigns it.
    ''' </summary>
    Dim mBaseDocument As Document

    'The list of QIHI parties from income with sum used in expense methods from window QWExpSelectDialog
    Private mQWExpSelectedPartiesList As List(Of MTEngine.PartyRow)

    ''' <summary>
    ''' Party key read by FindRowInList. Expense assigns mPartyBase and mPartyRow just before each
    ''' RowList1.FindAll call, so the predicate gets its key from these fields rather than from
    ''' arguments.
    ''' </summary>
    Private mPartyBase As Guid
    Private mPartyRow As Integer
    #End Region

    #Region " Constructors "
    ''' <summary>
    ''' To avoid of an explicit creation of instances of the QWEngine class in client code. Only BusinessObjectsServer class can hold an instance of the QWEngine class
    ''' </summary>
    ''' <param name="BOS">Instance of class _BusinessObjectsServer_ used to create the instance of the QWEngine class</param>
    ''' <remarks>For the class to support working in a transaction. An instance of BusinessObjectsServers class can work with state of the transaction while the instance of an inner class can't</remarks>
    Protected Friend Sub New(ByVal BOS As BusinessObjectsServer, ByVal Document As Document)
        ' The document passed here is the one every insert, check and delete of this engine refers
        ' to, because mBaseDocument is assigned nowhere else; working on another document needs
        ' another engine.
        Me.BOS = BOS
        mBaseDocument = Document
        mRowsUB = -1
        ' The @Trans counter starts at 1. Each QWHI or QWPARTIES row inserted through this engine
        ' takes the current value and then advances it by one, so rows of one save are numbered 1,
        ' 2, 3 in insertion order.
        mTransNum = 1
    End Sub

    ''' <summary>
    ''' Initializes mTransNum
    ''' </summary>
    ''' <remarks>Used in Transactional framework</remarks>
    Public Sub Initialize()
        ' Rows written after this call are numbered from 1 again, regardless of how many rows
        ' earlier calls on the same engine inserted.
        mTransNum = 1
    End Sub

    #End Region

    ''' <summary>
    ''' The list of QIHI parties from income with sum used in expense methods from window QWExpSelectDialog
    ''' </summary>
    Protected Friend Property qwExpSelectedPartiesList As List(Of MTEngine.PartyRow)
        Get
            ' Must be assigned before Expense is called with AutoSelectedParty False, because that
            ' path filters this list by grid row and has no fallback when it is Nothing.
            Return mQWExpSelectedPartiesList
        End Get
        Set(value As List(Of MTEngine.PartyRow))
            ' Expense reads the list only through FindAll, which builds a new list, so its later
            ' RemoveAll on the stored rows does not shorten the list assigned here.
            mQWExpSelectedPartiesList = value
        End Set
    End Property

    ''' <summary>
    ''' Projection of one QWHI row used by the delete checks. DbCr True marks an income row and
    ''' False an expense row, matching the sign used in every SUM over fDBCR.
    ''' </summary>
    Private Class QWHIRow
        Public Property Department As String
        Public Property MTID As Integer
        Public Property MTCode As String
        Public Property EmplID As Integer
        Public Property EmplCode As String
        Public Property DbCr As Boolean
    End Class

    ''' <summary>
    ''' Net quantity of one party row on one date. Expense reads these for movements after the
    ''' document date and adds them one by one to check that the party never goes below zero later.
    ''' </summary>
    Private Class PartyRowShort
        Public Property PartyBase As Guid
        Public Property PartyRow As Integer
        Public Property Qty As Decimal
        Public Property DocDate As Date
    End Class

    #Region " Add|Edit QWParty row "
    ''' <summary>
    ''' Adding new QWParty row
    ''' </summary>
    ''' <param name="MTID">Material ISN</param>
    ''' <param name="IncomeDate"></param>
    ''' <param name="PartnerID">Partner ID</param>
    ''' <param name="Cost">The price of one piece cost of a party row </param>
    ''' <param name="CostVAT">VAT of a cost of party row</param>
    ''' <param name="VAT">Flag veryfying whether VAT corresponds to the cost equals (true) or not equals to zero (false)</param>
    ''' <param name="PartyBase">Party ISN, in case of drafts is equal to a draft ISN</param>
    ''' <param name="PartyRow">Party row matches to a row of a grid</param>
    ''' <param name="GlobalPartyBase">Original party ISN, in case of drafts is equal to an original document ISN</param>
    ''' <param name="GlobalPartyRow">Original row of a party row, matches to a row of an original document</param>
    Protected Friend Sub CreateQWParty(ByVal MTID As Integer, ByVal IncomeDate As Date,
                                       ByVal PartnerID As Integer, ByVal Cost As Decimal, ByVal CostVAT As Decimal,
                                       ByVal VAT As Boolean, ByRef PartyBase As Guid, ByRef PartyRow As Integer,
                                       ByRef GlobalPartyBase As Guid, ByRef GlobalPartyRow As Integer,
                                       Optional bForExploit As Boolean = False, Optional IncomeDocISN As Guid = Nothing)

        'if 0 then do nothing, 
        '1 - Add Party, 2 - Edit Party
        Dim flagAddEdit As Short = 0
        ' The material's expense method picks the path. Method "5" shares one party row numbered
        ' -2 per material. Any other method keys the party by the caller's PartyBase and PartyRow.
        ' flagAddEdit ends as 0, which writes nothing, as 1, which inserts through asp_addQWParty,
        ' or as 2, which updates through asp_editQWParty.
        Dim ExpenseMethod As String = BOS.Cache.Materials().GetMaterialByID(MTID, True).ExpenseMethod
        Using com As New SqlCommand
            With com
                .Connection = BOS.Connection()
                'For averege cost schema only one QWParty row are created for one organization (table QWPARTIES) , with fPARTYROW = -2 and  one PartyBase
                If ExpenseMethod = "5" Then
                    ' A -2 row found in QWPARTIES is reused only when ExistPartiesRowForAverage
                    ' also reports it. A found row alone therefore does not prevent a new party
                    ' base from being generated and inserted.
                    Dim bAvgPartyRowExist As Boolean = BOS.CS().ExistPartiesRowForAverage(MTID, False)
                    .CommandText = " SELECT fPARTYBASE FROM QWPARTIES " &
                               "  WHERE fMTID = @MTID AND fPARTYROW = -2 "

                    .Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
                    Using r As SqlDataReader = .ExecuteReader
                        ' Three outcomes. If the row is found and confirmed, its fPARTYBASE is
                        ' reused and nothing is written. If the row is found but not confirmed, or
                        ' if no row exists, a fresh Guid.NewGuid is used and the party is
                        ' inserted.
                        If r.Read Then
                            If Not bAvgPartyRowExist Then
                                PartyBase = Guid.NewGuid
                                flagAddEdit = 1
                            Else
                                flagAddEdit = 0
                                PartyBase = r.GetGuid(r.GetOrdinal("fPARTYBASE"))
                            End If
                        Else
                            flagAddEdit = 1
                            PartyBase = Guid.NewGuid
                        End If
                    End Using
                    ' The ByRef outputs are overwritten for this scheme whatever the caller
                    ' passed. The global and local base become the same Guid, and both row numbers
                    ' become -2.
                    GlobalPartyBase = PartyBase
                    PartyRow = -2
                    GlobalPartyRow = PartyRow
                Else

                    ' For any other method the party is inserted when no QWPARTIES row has this
                    ' base and row yet, and edited otherwise. Calling twice with the same key
                    ' therefore updates the row instead of duplicating it.
                    .CommandText = " IF EXISTS(SELECT * FROM QWPARTIES " &
                                   " WHERE fPARTYBASE = @PartyBase AND fPARTYROW = @PartyRow) " &
                                   " SELECT 1 ELSE SELECT 0 "

                    .Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = PartyBase
                    .Parameters.Add("@PartyRow", SqlDbType.Int).Value = PartyRow

                    ' The probe returns 1 or 0, so only an existing row selects the edit branch.
                    Dim IsExistRows As Short = CShort(.ExecuteScalar)
                    If IsExistRows > 0 Then
                        flagAddEdit = 2
                    Else
                        flagAddEdit = 1
                    End If
                End If

                'Party table
                If flagAddEdit <> 0 Then
                    ' The probe query left @MTID, or @PartyBase and @PartyRow, on the command.
                    ' Clearing them lets the procedure parameters below be added without duplicate
                    ' names.
                    .Parameters.Clear()
                    .CommandType = CommandType.StoredProcedure

                    Select Case flagAddEdit
                        Case 1
                            .CommandText = "asp_addQWParty"
                            ' Only the insert receives the global base and row, so an edit keeps
                            ' the global link stored when the party was created.
                            .Parameters.Add("@GlobalPartyBase", SqlDbType.UniqueIdentifier).Value = GlobalPartyBase
                            .Parameters.Add("@GlobalPartyRow", SqlDbType.Int).Value = GlobalPartyRow
                        Case 2
                            .CommandText = "asp_editQWParty"
                    End Select

                    .Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = PartyBase
                    .Parameters.Add("@PartyRow", SqlDbType.Int).Value = PartyRow
                    ' The party date is the IncomeDate argument, not the document date, and @Trans
                    ' shares the counter used by the QWHI inserts.
                    .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = IncomeDate
                    .Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
                    .Parameters.Add("@Trans", SqlDbType.SmallInt).Value = mTransNum
                    ' For exploitation with a known income document, the partner on that
                    ' document's PARTIES row replaces the PartnerID argument. An IncomeDocISN left
                    ' at its default Guid.Empty keeps the argument.
                    If bForExploit AndAlso (IncomeDocISN <> Nothing) Then PartnerID = GetPartiesPartnerID(IncomeDocISN)
                    .Parameters.Add("@PartID", SqlDbType.Int).Value = PartnerID
                    .Parameters.Add("@Cost", SqlDbType.Money).Value = Cost
                    .Parameters.Add("@CostVAT", SqlDbType.Money).Value = CostVAT
                    .Parameters.Add("@VAT", SqlDbType.Bit).Value = VAT
                    .ExecuteNonQuery()
                    ' The counter advances only when a procedure actually ran, so a reused average
                    ' party (flag 0) consumes no number.
                    mTransNum += 1S
                End If
            End With
        End Using
    End Sub

    #End Region

    #Region " Delete QW transactions - DeleteTrans "
    ''' <summary>
    ''' Deleting records from _QWParties_ table 
    ''' </summary>
    Protected Friend Sub DeleteParty()
        Using com As New SqlCommand
            With com
                .Connection = BOS.Connection
                ' Removes the party rows whose own base is this document's ISN. The same
                ' @PartyBase parameter is then reused to clear the QWEXPDRAFTLIST entries of that
                ' base. Rows linked only through fGLOBALPARTYBASE are not matched by either
                ' statement.
                .CommandText = " DELETE FROM QWPARTIES " &
                               " WHERE fPARTYBASE = @PartyBase "
                With .Parameters
                    .Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                End With
                .ExecuteNonQuery()

                'Delete from Draft tables
                .CommandText = " DELETE FROM QWEXPDRAFTLIST " &
                               " WHERE fPARTYBASE = @PartyBase "
                .ExecuteNonQuery()

            End With
        End Using
    End Sub

    #End Region

    #Region " QWIncome "
    ''' <summary>
    ''' Adds data in to the table _QWHI_ for incomes
    ''' </summary>
    ''' <param name="FADepartment">Code of Depratment</param>
    ''' <param name="EmplID">Embloyee ID</param>
    ''' <param name="PartyBase">Party ISN</param>
    ''' <param name="PartyRow">Party Row</param>
    ''' <param name="Curr">Code of currency supported</param>
    ''' <param name="MTID">Material ISN</param>
    ''' <param name="QTY">Quantity of material</param>
    ''' <param name="CostSumm">Summ of CostSumm in document's currency</param>
    ''' <param name="CurrCostSumm">Summ of CurrCostSumm in MAIN currency</param>
    ''' <param name="GridRow">Row number in Grid <remarks>The name of row number column is RowID</remarks></param>
    ''' <history>
    ''' - 22/01/07 Parameter Curr added
    ''' - 17/01/2007 Parameters TransNum and PartyRow added
    ''' </history>
    Protected Friend Sub QWIncome(ByVal FADepartment As String, ByVal EmplID As Integer, ByVal PartyBase As Guid,
                                  ByVal PartyRow As Integer, ByVal Curr As String, ByVal MTID As Integer,
                                  ByVal QTY As Decimal, ByVal CostSumm As Decimal, ByVal CurrCostSumm As Decimal,
                                  ByVal GridRow As Integer, ByVal PartnerID As Integer, ByVal OtherCorObject As String, ByVal Opcode As String)

        ' For a material with expense method "5", an income is refused while expenses of that
        ' material exist for the same department and employee. A document already stored passes
        ' its ISN to the check; a new one passes only its date.
        Dim objMaterial As MaterialsCacheRow = BOS.Cache.Materials().GetMaterialByID(MTID, True)
        'In case of average schema of expenses existing expenses for entered department and material must be checked
        If objMaterial.ExpenseMethod = "5" Then
            Dim resultIsTrue As Boolean
            Dim ExpenseDocISN As Guid
            Dim EmployeeCode As String = ""
            Dim objEmpl As EmployeesCacheRow = BOS.Cache.Employees().GetEmployeeByID(EmplID, True)
            ' The employee code is looked up only to fill the error message; an unknown employee
            ' leaves it empty instead of failing.
            If objEmpl IsNot Nothing Then EmployeeCode = objEmpl.EmployeeCode.Trim

            If mBaseDocument.StoredInDb Then
                resultIsTrue = modDocs.ExistExpensesForDepAndEmplForDraft(BOS, mBaseDocument.ISN, mBaseDocument.DocDate, MTID, FADepartment, EmplID, ExpenseDocISN)
                If resultIsTrue Then Throw New ASException(String.Format(Resources.Resources.ExistOutputForMTAndDep, objMaterial.MTCode, EmployeeCode, FADepartment, BOS.CS().GetDocumentDescription(ExpenseDocISN, DocumentDescriptionMode.TypeDateNum)))
            Else
                resultIsTrue = modDocs.ExistExpensesForDepAndEmplFromNextDate(BOS, mBaseDocument.DocDate, MTID, FADepartment, EmplID, ExpenseDocISN)
                If resultIsTrue Then Throw New ASException(String.Format(Resources.Resources.ExistOutputForMTAndDep, objMaterial.MTCode, EmployeeCode, FADepartment, BOS.CS().GetDocumentDescription(ExpenseDocISN, DocumentDescriptionMode.TypeDateNum)))
            End If

        End If

        ' Both sums are rounded to 2 decimals before validation and storage, so the check and the
        ' stored QWHI row see the same values.
        CostSumm = CostSumm.RoundAs(2)
        CurrCostSumm = CurrCostSumm.RoundAs(2)

        ' The income is refused only when both sums are zero or less. For example, CostSumm 0 with
        ' CurrCostSumm 5 passes and is stored unchanged.
        If CostSumm <= 0 AndAlso CurrCostSumm <= 0 Then Throw New ASException(Core.Resources.ValidateAmountGTZero)

        ' Quantity must be strictly positive; zero is refused like a negative value.
        If QTY <= 0 Then Throw New ASException(Resources.Resources.ValidateQuantIsPositive)

        Using com As New SqlCommand
            With com
                .Connection = BOS.Connection()

                .CommandType = CommandType.StoredProcedure
                ' asp_addQWHIRow inserts one movement. An income row has @DBCR True and zero @Summ
                ' and @CurSumm, so only the two cost sums carry its value.
                .CommandText = "asp_addQWHIRow"
                With .Parameters
                    .Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = PartyBase
                    .Add("@PartyRow", SqlDbType.Int).Value = PartyRow
                    .Add("@Date", SqlDbType.SmallDateTime).Value = mBaseDocument.DocDate
                    .Add("@OrderNum", SqlDbType.Int).Value = mBaseDocument.DocOrderNum
                    .Add("@MTID", SqlDbType.Int).Value = MTID
                    .Add("@FADep", SqlDbType.NChar, 3).Value = FADepartment
                    .Add("@EmplID", SqlDbType.Int).Value = EmplID
                    .Add("@Qty", SqlDbType.Money).Value = QTY
                    .Add("@CostSumm", SqlDbType.Money).Value = CostSumm
                    .Add("@Summ", SqlDbType.Money).Value = 0
                    .Add("@Cur", SqlDbType.NChar, 3).Value = Curr
                    .Add("@CurCostSumm", SqlDbType.Money).Value = CurrCostSumm
                    .Add("@CurSumm", SqlDbType.Money).Value = 0
                    .Add("@DBCR", SqlDbType.Bit).Value = True
                    .Add("@BASE", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                    .Add("@Trans", SqlDbType.SmallInt).Value = mTransNum
                    .Add("@RowID", SqlDbType.Int).Value = GridRow
                    .Add("@DocNum", SqlDbType.NVarChar, 13).Value = mBaseDocument.DocNum
                    .Add("@Comment", SqlDbType.NVarChar, 255).Value = mBaseDocument.Comment
                    .Add("@UserID", SqlDbType.SmallInt).Value = BOS.ConnectionManager().UserId
                    .Add("@Op", SqlDbType.Char, 3).Value = Opcode
                    ' Income rows store the PartnerID argument here, whereas expense rows and move
                    ' income rows store -1.
                    .Add("@PartIdCorObject", SqlDbType.Int).Value = PartnerID
                    .Add("@OtherCorObject", SqlDbType.NVarChar, 12).Value = OtherCorObject
                End With

                .ExecuteNonQuery()

            End With
            ' Advanced after the insert, so the next row written by this engine gets the following
            ' @Trans number.
            mTransNum += 1S
        End Using
    End Sub

    #End Region

    #Region " QWExpense "
    ''' <summary>
    ''' Adds data to _QWHI_ table for expenses 
    ''' </summary>
    ''' <param name="FADep">FADepartmenti Code</param>
    ''' <param name="EmplID">Employee ID</param>
    ''' <param name="MTID">Material ISN</param>
    ''' <param name="MTCode">Material Code</param>
    ''' <param name="ExpMethod">Expense method</param>
    ''' <param name="QTY">Material quantity</param>
    ''' <param name="GridRow">Row number in Grid <remarks>The name of row number column is RowID</remarks></param>
    ''' <param name="PartiesListForStore">Return to caller List od parties to be stored</param>
    ''' <param name="RowExpSum">Summ of expense isplayed in _MTGrid_</param>
    ''' <history>
    ''' - 17/01/2007 Parameters TransNum and PartyRow added
    ''' </history>
    Protected Friend Sub Expense(ByVal FADep As String, ByVal EmplID As Integer, ByVal MTID As Integer, ByVal MTCode As String, ByVal ExpMethod As String,
                                 ByVal QTY As Decimal, ByVal GridRow As Integer, ByVal OpCode As String, ByRef PartiesListForStore As List(Of MTEngine.PartyRow),
                                 ByVal AutoSelectedParty As Boolean, ByRef RowExpSum As Decimal, ByVal OtherCorObject As String)

        ' Consumes QTY of one material for one department and employee. It reads later movements,
        ' builds the party rows to charge (automatically or from the caller's selection), checks
        ' that no party goes negative on any later date, and stores one expense row per charged
        ' party. PartiesListForStore returns the stored rows, and RowExpSum returns the sum of
        ' their ExpSumma.
        Dim mQTY As Decimal = 0
        ' Both ByRef results are reset at entry, so they never carry values from a previous call
        ' into the totals.
        RowExpSum = 0
        Dim RemQTY As Decimal

        Dim SeekKey As New MTEngine.PartyRow
        Dim SeekKey1 As New PartyRowShort
        Dim RowList As List(Of PartyRowShort)
        Dim RowList1 As New List(Of PartyRowShort)
        PartiesListForStore = New List(Of MTEngine.PartyRow)
        Dim reader As SqlDataReader
        Dim PartyBaseOrdinal, PartyRowOrdinal As Integer
        Dim IncomeDateOrdinal, QTYOrdinal As Integer
        Dim SummOrdinal, OrderNumOrdinal, fDocNumOrdinal, fDocTypeOrdinal As Integer
        Dim EmployeeCode As String = ""

        Dim objEmpl As EmployeesCacheRow = BOS.Cache.Employees().GetEmployeeByID(EmplID, True)
        If objEmpl IsNot Nothing Then EmployeeCode = objEmpl.EmployeeCode.Trim

        ' A blank method argument is resolved from the material itself, so callers may pass an
        ' empty string.
        If String.IsNullOrWhiteSpace(ExpMethod) Then ExpMethod = BOS.CS().GetMaterialExpMethodByID(MTID)

        Using com As New SqlCommand
            With com

                .Connection = BOS.Connection
                .CommandTimeout = BOS.ReportQueryTimeout
                ' Net quantity per date and party row strictly after the document date, ordered by
                ' party and then by date. RowList1 keeps these rows, so that each charged party
                ' can later be walked forward through its own future movements.
                .CommandText = " SELECT fDATE, fPARTYBASE, fPARTYROW , " &
                                       "ISNULL(SUM(fQTY * (CASE fDBCR WHEN 0 then -1 ELSE 1 END)),0) AS QTY " &
                               " FROM QWHI " &
                               " WHERE fFADEPARTMENT = @FADep AND fEMPLID = @EmplID " &
                               "   AND fMTID = @MTID AND fDATE > @Date " &
                               " GROUP by fDATE, fPARTYBASE, fPARTYROW " &
                               " ORDER BY fPARTYBASE, fPARTYROW, fDATE "

                With .Parameters
                    .Add("@Date", SqlDbType.SmallDateTime).Value = mBaseDocument.DocDate
                    .Add("@MTID", SqlDbType.Int).Value = MTID
                    .Add("@FADep", SqlDbType.NChar, 3).Value = FADep
                    .Add("@EmplID", SqlDbType.Int).Value = EmplID
                End With

                ' Ordinals are looked up once per reader. The shared reader variable and ordinal
                ' variables are reassigned by the second query below.
                Using r As SqlDataReader = .ExecuteReader
                    reader = r
                    PartyBaseOrdinal = reader.GetOrdinal("fPARTYBASE")
                    PartyRowOrdinal = reader.GetOrdinal("fPARTYROW")
                    IncomeDateOrdinal = reader.GetOrdinal("fDATE")
                    QTYOrdinal = reader.GetOrdinal("QTY")
                    While reader.Read
                        SeekKey1 = New PartyRowShort
                        With SeekKey1
                            .PartyBase = reader.GetGuid(PartyBaseOrdinal)
                            .PartyRow = reader.GetInt32(PartyRowOrdinal)
                            .Qty = reader.GetDecimal(QTYOrdinal)
                            .DocDate = reader.GetDateTime(IncomeDateOrdinal)
                        End With
                        RowList1.Add(SeekKey1)
                    End While
                End Using

            End With
        End Using

        'Populate the list of parties to be store into _QWHI_ table. AutoSelectedPartiesList is populated with available rows existing 
        'from expense date including and raw in question has RowQTY > QTY. In this case the value of all rows besides the first 
        'ONE is fQTY.
        If AutoSelectedParty Then
            ' The query returns every party row with a positive net quantity on or before the
            ' document date, together with its net cost sum, income date and source document
            ' fields. Because HAVING keeps only Qty > 0, the unit cost division below never
            ' divides by zero.
            Dim AutoSelectedPartiesList As New List(Of MTEngine.PartyRow)
            Dim row1 As New MTEngine.PartyRow
            Using comm As New SqlCommand
                With comm
                    .Connection = BOS.Connection
                    .CommandTimeout = BOS.ReportQueryTimeout
                    .CommandText = " SELECT P.fDATE AS INCOMEDATE, " &
                                   "IsNull(D.fORDERNUM, 0) AS  fORDERNUM , " &
                                   "HI.fPARTYBASE, HI.fPARTYROW , " &
                                   "ISNULL(SUM(HI.fQTY         * (CASE HI.fDBCR WHEN 0 then -1 ELSE 1 END)),0) AS QTY , " &
                                   "ISNULL(SUM(HI.fCOSTSUMM    * (CASE HI.fDBCR WHEN 0 then -1 ELSE 1 END)),0) AS SUMM , " &
                                   "IsNull(D.fDOCTYPE, 0) AS fDOCTYPE, " &
                                   "IsNull(D.fDOCNUM, '') AS fDOCNUM " &
                                   " FROM QWHI AS HI " &
                                   "        INNER JOIN QWPARTIES AS P " &
                                   "                ON (HI.fPARTYBASE = P.fPARTYBASE AND HI.fPARTYROW = P.fPARTYROW) " &
                                   "   LEFT OUTER JOIN DOCUMENTS AS D " &
                                   "                ON (D.fISN = P.fPARTYBASE) " &
                                   " WHERE HI.fFADEPARTMENT = @FADep AND HI.fEMPLID = @EmplID " &
                                   "   AND HI.fMTID = @MTID AND HI.fDATE <= @Date " &
                                   " GROUP BY P.fDATE, HI.fPARTYBASE, HI.fPARTYROW, D.fORDERNUM , D.fDOCTYPE, D.fDOCNUM " &
                                   " HAVING ISNULL(SUM(HI.fQTY * (CASE HI.fDBCR WHEN 0 then -1 ELSE 1 END)),0) > 0 "


                    With .Parameters
                        .Add("@FADep", SqlDbType.NChar, 3).Value = FADep
                        .Add("@EmplID", SqlDbType.Int).Value = EmplID
                        .Add("@MTID", SqlDbType.Int).Value = MTID
                        .Add("@Date", SqlDbType.SmallDateTime).Value = mBaseDocument.DocDate
                    End With

                    Using r As SqlDataReader = .ExecuteReader
                        reader = r
                        PartyBaseOrdinal = reader.GetOrdinal("fPARTYBASE")
                        PartyRowOrdinal = reader.GetOrdinal("fPARTYROW")
                        QTYOrdinal = reader.GetOrdinal("QTY")
                        SummOrdinal = reader.GetOrdinal("SUMM")
                        OrderNumOrdinal = reader.GetOrdinal("fORDERNUM")
                        IncomeDateOrdinal = reader.GetOrdinal("INCOMEDATE")
                        fDocNumOrdinal = reader.GetOrdinal("fDOCNUM")
                        fDocTypeOrdinal = reader.GetOrdinal("fDOCTYPE")
                        While reader.Read
                            row1 = New MTEngine.PartyRow
                            With row1
                                .MTID = MTID
                                .GridRow = GridRow
                                .IncomeDate = reader.GetDateTime(IncomeDateOrdinal)
                                .Base = reader.GetGuid(PartyBaseOrdinal)
                                .Row = reader.GetInt32(PartyRowOrdinal)
                                .Qty = reader.GetDecimal(QTYOrdinal)
                                'sum - income row sum
                                .Cost = (reader.GetDecimal(SummOrdinal) / .Qty).RoundAs(2)
                                .Summa = reader.GetDecimal(SummOrdinal)
                                ' Order number, document type and number come from a left join on
                                ' DOCUMENTS, so a party base without a DOCUMENTS row gets 0, type
                                ' 0 and an empty number.
                                .OrderNum = reader.GetInt32(OrderNumOrdinal)
                                .Comment = BOS.CS().GetPartyDocDescription(CType(reader.GetByte(fDocTypeOrdinal), DocumentType), reader.GetString(fDocNumOrdinal))
                                .ExpQty = 0
                                .ExpSumma = 0
                            End With
                            AutoSelectedPartiesList.Add(row1)
                        End While

                    End Using
                End With
            End Using

            'The list is sorted in case of AVcg, FIFO, LIFO schema of expense only
            If AutoSelectedPartiesList.Count > 1 Then
                ' Methods "2" and "4" take the newest income first. Method "5" orders by SyntAcc
                ' and then order number. Every other method takes the oldest income first. Among
                ' rows with the same date, order number and then party row number decide.
                Dim SortedAutoSelectedPartiesList As New List(Of MTEngine.PartyRow)
                If ExpMethod = "2" OrElse ExpMethod = "4" Then
                    SortedAutoSelectedPartiesList.AddRange(From ListRow As MTEngine.PartyRow In AutoSelectedPartiesList _
                                               Order By ListRow.IncomeDate Descending, ListRow.OrderNum, ListRow.Row Select ListRow)
                ElseIf ExpMethod <> "5" Then

                    SortedAutoSelectedPartiesList.AddRange(From ListRow As MTEngine.PartyRow In AutoSelectedPartiesList _
                                               Order By ListRow.IncomeDate, ListRow.OrderNum, ListRow.Row Select ListRow)
                Else
                    ' Exploit schema of expense
                    SortedAutoSelectedPartiesList.AddRange(From ListRow As MTEngine.PartyRow In AutoSelectedPartiesList _
                                               Order By ListRow.SyntAcc, ListRow.OrderNum Select ListRow)
                End If
                AutoSelectedPartiesList = SortedAutoSelectedPartiesList
            End If

            ' Total available over all party rows. If it falls short, the expense is refused with
            ' the shortage shown as a negative number; 7 available against 10 requested reports
            ' -3.
            For Each SeekKey In AutoSelectedPartiesList
                mQTY += SeekKey.Qty
            Next
            'If remaining QTY of all parties ia less then expense quantity then cancel operation
            If mQTY < QTY Then Throw New ASException(String.Format(Resources.Resources.MTEgineInavidNegativeQTY, mQTY - QTY, FADep, MTCode, mBaseDocument.DocDate.FormatDDMMYY))

            ' Rows are drained greedily in list order until QTY reaches 0. With rows of 5 (sum 50)
            ' and 10 (sum 120) and QTY 8, the first row gives ExpQty 5 and ExpSumma 50. The second
            ' gives ExpQty 3 and ExpSumma 120 / 10 * 3 = 36. Later rows are skipped and are not
            ' stored.
            For Each SeekKey In AutoSelectedPartiesList

                If SeekKey.Qty > 0 AndAlso QTY <> 0 Then

                    If QTY >= SeekKey.Qty Then
                        'the quantity in row is consumed completly
                        SeekKey.ExpQty = SeekKey.Qty
                        SeekKey.ExpSumma = SeekKey.Summa
                        QTY -= SeekKey.Qty
                    Else
                        'the quantity of row is consumed not completly
                        SeekKey.ExpQty = QTY
                        SeekKey.ExpSumma = (SeekKey.Summa / SeekKey.Qty * QTY).RoundAs(2)
                        QTY = 0
                    End If

                    ' These fields feed FindRowInList, so they must be set before the FindAll that
                    ' follows.
                    mPartyBase = SeekKey.Base
                    mPartyRow = SeekKey.Row

                    ' RowList holds this party row's net movement per later date, oldest first. If
                    ' 10 are on hand, 8 are expensed and a later date nets -3, the running
                    ' remainder goes from 2 to -1, and the expense is refused naming that date.
                    RowList = RowList1.FindAll(AddressOf FindRowInList)

                    'The calculation of the remaining qty of other parties rows after a row expense
                    RemQTY = SeekKey.ExpQty * (-1) + SeekKey.Qty

                    'Checking whether the party row remaining qty becomes less than zero after a row expense
                    For Each SeekKey1 In RowList
                        RemQTY += SeekKey1.Qty
                        If RemQTY < 0 Then Throw New ASException(String.Format(Resources.Resources.MTEgineInavidNegativeQTY, RemQTY, FADep, MTCode, SeekKey1.DocDate.FormatDDMMYY))
                    Next

                    ' Only rows that received part of the expense reach the stored list. Untouched
                    ' rows keep ExpQty 0 from their initialisation.
                    PartiesListForStore.Add(SeekKey)
                End If
            Next
        Else
            Dim SelectedPartiesList As List(Of MTEngine.PartyRow)
            ' SelectedPartiesList contains parameters selected in the MTEngineFAExpense window and PartyRows created in it
            Dim AddressRows As New MTRowFindPredicate(GridRow)
            ' Manual mode collects the rows the caller selected for this grid row through
            ' MTRowFindPredicate. FindAll returns a new list, so the later RemoveAll does not
            ' change mQWExpSelectedPartiesList.
            SelectedPartiesList = mQWExpSelectedPartiesList.FindAll(AddressOf AddressRows.FindGridRowInList)

            If SelectedPartiesList.Count > 0 Then

                ' The selected quantities must add up exactly to QTY; selections of 4 and 5
                ' against an expense of 10 are refused.
                Dim PartiesExpQty As Decimal = SelectedPartiesList.Sum(Function(row) row.ExpQty)
                If PartiesExpQty <> QTY Then Throw New ASException(String.Format(Resources.Resources.ValidateQWRowQTYAndPartiesQty, QTY, PartiesExpQty, FADep, EmployeeCode, MTCode))

                'Refresh values of MTID field in records of those QWParty rows that were created earlier in MTEngineFAExpense window
                For Each row As MTEngine.PartyRow In SelectedPartiesList
                    ' Runs for every selected row before the balance queries below, so those
                    ' queries read QWHI after the refresh.
                    BOS.CS().RefreshQWPartyData(row, FADep, EmplID)
                Next

                'Checking whether a deleting or changing of material lead to the negative sign in balance for this FADepartment of the selected party row(s)
                'with the party added in MTEngineFAExpense window
                Dim MTIDViolated As Guid = Nothing
                ' Only rows with a positive ExpQty are checked. For each, the party row's net
                ' quantity up to the document date is grouped by material, and the first group
                ' read decides. Another material sets MTIDViolated and leaves the loop; too small
                ' a balance throws; no rows at all throws with the requested quantity.
                For Each row As MTEngine.PartyRow In SelectedPartiesList
                    If row.ExpQty > 0 Then

                        Using comm As New SqlCommand
                            With comm
                                .Connection = BOS.Connection()
                                .CommandTimeout = BOS.ReportQueryTimeout

                                .CommandText = " SELECT fMTID, ISNULL(SUM(fQTY * (CASE fDBCR WHEN 0 then -1 ELSE 1 END)),0) AS QTY " & _
                                    " FROM QWHI " & _
                                    " WHERE fFADEPARTMENT = @FADep AND fEMPLID = @EmplID " & _
                                    "   AND fPARTYBASE = @PartyBase AND fPARTYROW = @PartyRow AND fDATE <= @Date " & _
                                    " GROUP BY fMTID "

                                With .Parameters
                                    .Add("@FADep", SqlDbType.NChar, 3).Value = FADep
                                    .Add("@EmplID", SqlDbType.Int).Value = EmplID
                                    .Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = row.Base
                                    .Add("@PartyRow", SqlDbType.Int).Value = row.Row
                                    .Add("@Date", SqlDbType.SmallDateTime).Value = mBaseDocument.DocDate
                                End With

                                Using r As SqlDataReader = .ExecuteReader
                                    If r.Read Then
                                        Dim MTIDOrdinal As Integer = r.GetOrdinal("fMTID")
                                        QTYOrdinal = r.GetOrdinal("QTY")
                                        SeekKey = New MTEngine.PartyRow
                                        SeekKey.Qty = r.GetDecimal(QTYOrdinal)

                                        If r.GetInt32(MTIDOrdinal) <> MTID Then
                                            MTIDViolated = row.Base
                                            Exit For
                                        Else
                                            If SeekKey.Qty < row.ExpQty Then Throw New ASException(String.Format(Resources.Resources.MTEgineInavidNegativeQTY, SeekKey.Qty - row.ExpQty, FADep, MTCode, mBaseDocument.DocDate.FormatDDMMYY))
                                        End If
                                    Else
                                        Throw New ASException(String.Format(Resources.Resources.MTEgineInavidNegativeQTY, row.ExpQty, FADep, MTCode, mBaseDocument.DocDate.FormatDDMMYY))
                                    End If
                                End Using
                            End With
                        End Using

                        ' As in the automatic path, the party key is set for FindRowInList. The
                        ' remainder starts at the on-hand SeekKey.Qty less ExpQty and is then
                        ' walked forward over later dates.
                        mPartyBase = row.Base
                        mPartyRow = row.Row

                        RowList = RowList1.FindAll(AddressOf FindRowInList)

                        'The calculation of the remaining qty of other parties rows after a row expense
                        RemQTY = row.ExpQty * (-1) + SeekKey.Qty

                        'Checking whether the party row remaining qty becomes less than zero after a row expense
                        For Each SeekKey1 In RowList
                            RemQTY += SeekKey1.Qty
                            If RemQTY < 0 Then Throw New ASException(String.Format(Resources.Resources.MTEgineInavidNegativeQTY, RemQTY, FADep, MTCode, SeekKey1.DocDate.FormatDDMMYY))
                        Next

                    End If
                Next

                ' Checked only after the loop. Guid.Empty means every checked party belonged to
                ' this material.
                If MTIDViolated <> Nothing Then Throw New ASException(String.Format(Resources.Resources.PartyMTIDinequality, BOS.CS().GetDocumentDescription(MTIDViolated, DocumentDescriptionMode.TypeDateNum)))

                ' The selected rows become the stored list, keeping the ExpQty and ExpSumma the
                ' caller set on them.
                PartiesListForStore = SelectedPartiesList
            Else
                ' A selection that is empty for this grid row is refused, so the method never
                ' finishes without storing anything in manual mode.
                Throw New ASException(String.Format(Resources.Resources.EmptyQWPartiesList, FADep, EmployeeCode, MTCode, QTY))
            End If

        End If

        'Delete party rows with QTY = 0
        PartiesListForStore.RemoveAll(AddressOf FindZeroQtyInList)

        'PartiesListForStore contains parties that escaped the filtering above
        For Each Row As MTEngine.PartyRow In PartiesListForStore
            'Cheking whether the expense and income of the same material occur one date in one department simultaneously. This condition is contravened only in case of average schema of expense.
            If ExpMethod = "5" Then
                ' For method "5" the same-date income and expense check runs once per stored row.
                ' Its arguments do not vary between rows, so the first row decides. A stored
                ' document passes its ISN to the check, while a new one passes only its date.
                Dim resultIsTrue As Boolean
                Dim IncomeDocISN, ExpenseDocISN As Guid
                If mBaseDocument.StoredInDb Then
                    resultIsTrue = modDocs.ExistIncomeAndExpenseForDepAndEmpl(BOS, mBaseDocument.ISN, mBaseDocument.DocDate, MTID, FADep, EmplID, IncomeDocISN, ExpenseDocISN)
                    If resultIsTrue Then Throw New ASException(String.Format(Resources.Resources.ExistInputAndOutputForMTAndDep, MTCode, EmployeeCode, FADep, mBaseDocument.DocDate.FormatDDMMYY, BOS.CS().GetDocumentDescription(ExpenseDocISN, DocumentDescriptionMode.TypeDateNum), BOS.CS().GetDocumentDescription(IncomeDocISN, DocumentDescriptionMode.TypeDateNum)))
                Else
                    resultIsTrue = modDocs.ExistIncomeAndExpenseForDepAndEmplForNexDate(BOS, mBaseDocument.DocDate, MTID, FADep, EmplID, IncomeDocISN, ExpenseDocISN)
                    If resultIsTrue Then Throw New ASException(String.Format(Resources.Resources.ExistInputAndOutputForMTAndDep, MTCode, EmployeeCode, FADep, mBaseDocument.DocDate.FormatDDMMYY, BOS.CS().GetDocumentDescription(ExpenseDocISN, DocumentDescriptionMode.TypeDateNum), BOS.CS().GetDocumentDescription(IncomeDocISN, DocumentDescriptionMode.TypeDateNum)))
                End If
            End If


            ' Store data in QWHI table
            StoreToTableExpRow(FADep, EmplID, MTID, Row, OpCode, OtherCorObject)
            ' RowExpSum adds the ExpSumma of each stored row; the greedy example above returns 50
            ' + 36 = 86.
            RowExpSum += Row.ExpSumma
        Next
    End Sub

    ''' <summary>
    ''' Adds income rows to _QWHI_ table for the parties of a move document
    ''' </summary>
    Protected Friend Sub IncomeForMove(ByVal FADep As String, ByVal EmplID As Integer, ByVal MTID As Integer, ByVal GridRow As Integer,
                                       ByVal OtherCorObject As String, ByVal Opcode As String, ByVal PartiesListForStore As List(Of MTEngine.PartyRow))

        ' Writes the receiving side of a move. Each party row with a positive ExpQty becomes an
        ' income row under the same party base and row, valued at its ExpSumma in the currency
        ' code from BOS.NCC().
        Dim objMaterial As MaterialsCacheRow = BOS.Cache.Materials().GetMaterialByID(MTID, True)
        Dim ExpenseDocISN As Guid
        'In case of average schema of expenses existing expenses for entered department and material must be checked
        If objMaterial.ExpenseMethod = "5" Then
            Dim EmployeeCode As String = ""
            Dim objEmpl As EmployeesCacheRow = BOS.Cache.Employees().GetEmployeeByID(EmplID, True)
            If objEmpl IsNot Nothing Then EmployeeCode = objEmpl.EmployeeCode.Trim

            ' For method "5" the expense-existence check runs once per row with a positive ExpQty.
            ' Its arguments do not depend on the row, so it either fails on the first such row or
            ' never fails.
            If mBaseDocument.StoredInDb Then
                For Each Row As MTEngine.PartyRow In PartiesListForStore
                    If Row.ExpQty > 0 AndAlso modDocs.ExistExpensesForDepAndEmplForDraft(BOS, mBaseDocument.ISN, mBaseDocument.DocDate, MTID, FADep, EmplID, ExpenseDocISN) Then
                        Throw New ASException(String.Format(Resources.Resources.ExistOutputForMTAndAcc, objMaterial.MTCode, EmployeeCode, FADep, BOS.CS().GetDocumentDescription(ExpenseDocISN, DocumentDescriptionMode.TypeDateNum)))
                    End If
                Next
            Else
                For Each Row As MTEngine.PartyRow In PartiesListForStore
                    If Row.ExpQty > 0 AndAlso modDocs.ExistExpensesForDepAndEmplFromNextDate(BOS, mBaseDocument.DocDate, MTID, FADep, EmplID, ExpenseDocISN) Then
                        Throw New ASException(String.Format(Resources.Resources.ExistOutputForMTAndAcc, objMaterial.MTCode, EmployeeCode, FADep, BOS.CS().GetDocumentDescription(ExpenseDocISN, DocumentDescriptionMode.TypeDateNum)))
                    End If
                Next
            End If
        End If

        Using com As New SqlCommand
            With com
                .Connection = BOS.Connection()
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_addQWHIRow"
                ' One command serves all rows, so its parameters are cleared after each execute.
                ' Rows with ExpQty of zero or less write nothing and take no @Trans number.
                For Each Row As MTEngine.PartyRow In PartiesListForStore
                    If Row.ExpQty > 0 Then
                        .Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = Row.Base
                        .Parameters.Add("@PartyRow", SqlDbType.Int).Value = Row.Row
                        .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = mBaseDocument.DocDate
                        .Parameters.Add("@OrderNum", SqlDbType.Int).Value = mBaseDocument.DocOrderNum
                        .Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
                        .Parameters.Add("@FADep", SqlDbType.NChar, 3).Value = FADep
                        .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                        .Parameters.Add("@Qty", SqlDbType.Money).Value = Row.ExpQty
                        .Parameters.Add("@Summ", SqlDbType.Money).Value = 0
                        .Parameters.Add("@Cur", SqlDbType.NChar, 3).Value = BOS.NCC()
                        .Parameters.Add("@CurSumm", SqlDbType.Money).Value = 0
                        .Parameters.Add("@CostSumm", SqlDbType.Money).Value = Row.ExpSumma
                        .Parameters.Add("@CurCostSumm", SqlDbType.Money).Value = Row.ExpSumma
                        .Parameters.Add("@Trans", SqlDbType.SmallInt).Value = mTransNum
                        ' Grid row 3 is stored as 15003, which keeps these income rows distinct
                        ' from the plain grid row numbers that StoreToTableExpRow writes, as long
                        ' as grid rows stay below 15000.
                        .Parameters.Add("@RowID", SqlDbType.Int).Value = GridRow + 15000
                        .Parameters.Add("@DocNum", SqlDbType.NVarChar, 13).Value = mBaseDocument.DocNum
                        .Parameters.Add("@Comment", SqlDbType.NVarChar, 255).Value = mBaseDocument.Comment
                        .Parameters.Add("@DBCR", SqlDbType.Bit).Value = True
                        .Parameters.Add("@BASE", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                        .Parameters.Add("@UserID", SqlDbType.SmallInt).Value = BOS.ConnectionManager().UserId
                        .Parameters.Add("@Op", SqlDbType.Char, 3).Value = Opcode
                        .Parameters.Add("@PartIdCorObject", SqlDbType.Int).Value = -1
                        .Parameters.Add("@OtherCorObject", SqlDbType.NVarChar, 12).Value = OtherCorObject
                        .ExecuteNonQuery()
                        mTransNum += 1S
                        .Parameters.Clear()
                    End If
                Next
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Stores an expense row of a party into _QWHI_ table
    ''' </summary>
    Private Sub StoreToTableExpRow(ByVal FADep As String, ByVal EmplID As Integer, ByVal MTID As Integer, ByVal Row As MTEngine.PartyRow,
                                   ByVal OpCode As String, ByVal OtherCorObject As String)
        ' Inserts one expense row (@DBCR False) for a charged party. Quantity and cost are ExpQty
        ' and ExpSumma, and the same ExpSumma fills both cost sums. The currency is BOS.NCC(), the
        ' corresponding partner is -1, and the grid row comes from the PartyRow itself.
        Using com As New SqlCommand
            With com
                .Connection = BOS.Connection()
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_addQWHIRow"
                With .Parameters
                    .Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = Row.Base
                    .Add("@PartyRow", SqlDbType.Int).Value = Row.Row
                    .Add("@Date", SqlDbType.SmallDateTime).Value = mBaseDocument.DocDate
                    .Add("@OrderNum", SqlDbType.Int).Value = mBaseDocument.DocOrderNum
                    .Add("@MTID", SqlDbType.Int).Value = MTID
                    .Add("@FADep", SqlDbType.NChar, 3).Value = FADep
                    .Add("@EmplID", SqlDbType.Int).Value = EmplID
                    .Add("@Qty", SqlDbType.Money).Value = Row.ExpQty
                    .Add("@CostSumm", SqlDbType.Money).Value = Row.ExpSumma
                    .Add("@Summ", SqlDbType.Money).Value = 0D
                    .Add("@Cur", SqlDbType.NChar, 3).Value = BOS.NCC()
                    .Add("@CurCostSumm", SqlDbType.Money).Value = Row.ExpSumma
                    .Add("@CurSumm", SqlDbType.Money).Value = 0D
                    .Add("@DBCR", SqlDbType.Bit).Value = False
                    .Add("@BASE", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                    .Add("@Trans", SqlDbType.SmallInt).Value = mTransNum
                    .Add("@RowID", SqlDbType.Int).Value = Row.GridRow
                    .Add("@DocNum", SqlDbType.NVarChar, 13).Value = mBaseDocument.DocNum
                    .Add("@Comment", SqlDbType.NVarChar, 255).Value = mBaseDocument.Comment
                    .Add("@UserID", SqlDbType.SmallInt).Value = BOS.ConnectionManager().UserId
                    .Add("@Op", SqlDbType.Char, 3).Value = OpCode
                    .Add("@PartIdCorObject", SqlDbType.Int).Value = -1
                    .Add("@OtherCorObject", SqlDbType.NVarChar, 12).Value = OtherCorObject
                End With
                .ExecuteNonQuery()
            End With
            ' One number is consumed per expense row, after the insert has run.
            mTransNum += 1S
        End Using
    End Sub
    #End Region

    #Region " DeleteTrans "
    ''' <summary>
    ''' Deleting records from _QWHI_ table by document ISN
    ''' </summary>
    ''' <returns>True if deleting allowed or False otherwise</returns>
    Protected Friend Function DeleteTrans(Optional bForDraftMode As Boolean = False) As Boolean
        ' Throws ASException when removing this document's QWHI rows would leave a balance
        ' negative. Otherwise it deletes the document's draft list and QWHI rows and returns
        ' whether any QWHI row was removed. The checks depend on the kind of document: party
        ' documents, move documents that are not drafts, and any other document holding method "5"
        ' rows.
        Dim Result As Boolean
        Dim MTAverageList As New List(Of QWHIRow)
        Dim MTFIFOLIFOList As New List(Of QWHIRow)
        Dim LocalDocument As Document = mBaseDocument
        ' Splits the document's QWHI rows into method "5" rows and all other rows; both lists
        ' drive the branches below.
        GetDocMTLIST(MTAverageList, MTFIFOLIFOList)
        If modDocs.IsQWPartyDoc(LocalDocument.DocType) Then
            ' A party document without method "5" rows is handled in one of two ways. When its ISN
            ' is in the party table, any operation on its parties blocks the delete. When it is
            ' not, the parties referenced by its QWHI rows are checked instead.
            If MTAverageList.Count = 0 Then
                If modDocs.ExistISNInPartyTable(Me.BOS, LocalDocument.ISN, False) Then
                    If modDocs.ExistOperationsWithParty(Me.BOS, LocalDocument.ISN, False) Then
                        If bForDraftMode Then
                            Throw New ASException(String.Format(Resources.Resources.PartyExistsOperationsForDraft, "(" & Me.BOS.CS().GetPartyDocDescription(LocalDocument.DocType, LocalDocument.DocNum) & ", " & Core.Resources.DateShort & " " & LocalDocument.DocDate.FormatDDMMYY & ")"))
                        Else
                            Throw New ASException(String.Format(Resources.Resources.PartyExistsOperations, "(" & Me.BOS.CS().GetPartyDocDescription(LocalDocument.DocType, LocalDocument.DocNum) & ", " & Core.Resources.DateShort & " " & LocalDocument.DocDate.FormatDDMMYY & ")"))
                        End If
                    End If
                Else
                    'get list of party rows
                    Dim partyList As New List(Of Guid)

                    ' Collects fPARTYBASE of every QWHI row of this document. Duplicates are kept,
                    ' so a party that appears twice is checked twice.
                    Using Com As New SqlCommand
                        With Com
                            .Connection = Me.BOS.Connection
                            .CommandText = " SELECT fPARTYBASE " & _
                                " FROM QWHI " & _
                                " WHERE fBASE = @Base "

                            With .Parameters
                                .Add("@Base", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                            End With

                            Using r As SqlDataReader = .ExecuteReader

                                While r.Read
                                    partyList.Add(r.GetGuid(r.GetOrdinal("fPARTYBASE")))
                                End While
                            End Using
                        End With
                    End Using

                    'Checking whether given party has negative qty
                    Using com As New SqlCommand
                        With com
                            .Connection = BOS.Connection()
                            '@Base is ISN <> with given
                            .CommandText = " SELECT isnull(SUM(fQTY * (CASE fDBCR WHEN 0 then -1 ELSE 1 END)), 0) AS QTY " & _
                                    " FROM QWHI " & _
                                    " WHERE fPARTYBASE = @PartyBase AND fBASE <> @DocISN "

                            ' Sums each party's net quantity over all other documents. A negative
                            ' total means the other documents take out more than they bring in
                            ' without this one; for example, +10 and -12 elsewhere give -2 and
                            ' block the delete. @PartyBase is then set for each party inside the
                            ' loop.
                            .Parameters.Add("@DocISN", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                            .Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier)
                            'Тут проверяется только остаток по qwHI, партии в сумме не контролируются, так как qwhi сворачивается по партии и материалу
                            For Each row As Guid In partyList
                                .Parameters("@PartyBase").Value = row

                                Using r As SqlDataReader = .ExecuteReader
                                    'Checking whether the party remaining qty becomes negative
                                    If r.Read AndAlso r.GetDecimal(r.GetOrdinal("QTY")) < 0 Then
                                        If bForDraftMode Then
                                            Throw New ASException(String.Format(Resources.Resources.PartyExistsOperationsForDraft, "(" & Me.BOS.CS().GetPartyDocDescription(mBaseDocument.DocType, mBaseDocument.DocNum) & ", " & Core.Resources.DateShort & " " & mBaseDocument.DocDate.FormatDDMMYY & ")"))
                                        Else
                                            Throw New ASException(String.Format(Resources.Resources.PartyExistsOperations, "(" & Me.BOS.CS().GetPartyDocDescription(mBaseDocument.DocType, mBaseDocument.DocNum) & ", " & Core.Resources.DateShort & " " & mBaseDocument.DocDate.FormatDDMMYY & ")"))
                                        End If
                                    End If
                                End Using
                            Next
                        End With
                    End Using
                End If
            Else
                'Performing expense for those rows of _QWHI_ table that coincide with parameters of expense in the income document

                Dim resultIsTrue As Boolean
                ' Method "5" rows of a party document are checked first. An income row is blocked
                ' by existing expenses of the same material, department and employee; an expense
                ' row is blocked by an income and expense pair on the same date.
                For Each Row As QWHIRow In MTAverageList
                    'Cheking whether the expense and income of the same material occur one date in one department simultaneously. This condition is contravened only in case of average method of calculating of prices.
                    Dim IncomeDocISN, ExpenseDocISN As Guid
                    If Row.DbCr Then
                        resultIsTrue = modDocs.ExistExpensesForDepAndEmpl(BOS, mBaseDocument.ISN, mBaseDocument.DocDate, Row.MTID, Row.Department, Row.EmplID, ExpenseDocISN)
                        If resultIsTrue Then Throw New ASException(String.Format(Resources.Resources.ExistOutputForMTAndDep, Row.MTCode, Row.EmplCode, Row.Department, BOS.CS().GetDocumentDescription(ExpenseDocISN, DocumentDescriptionMode.TypeDateNum)))

                    Else
                        resultIsTrue = modDocs.ExistIncomeAndExpenseForDepAndEmpl(BOS, mBaseDocument.ISN, mBaseDocument.DocDate, Row.MTID, Row.Department, Row.EmplID, ExpenseDocISN, IncomeDocISN)
                        If resultIsTrue Then Throw New ASException(String.Format(Resources.Resources.ExistInputAndOutputForMTAndDep, Row.MTCode, Row.EmplCode, Row.Department, mBaseDocument.DocDate.FormatDDMMYY, BOS.CS().GetDocumentDescription(IncomeDocISN, DocumentDescriptionMode.TypeDateNum), BOS.CS().GetDocumentDescription(ExpenseDocISN, DocumentDescriptionMode.TypeDateNum)))
                    End If
                Next

                ' RemQTY and CostSumm are passed to GetMTRemByDepAndEmpl for each income row, and
                ' RemQTY then serves as the starting balance for the forward walk.
                Dim RemQTY As Decimal = 0
                Dim SummQTY As Decimal = 0
                Dim CostSumm As Decimal = 0

                Using com As New SqlCommand
                    With com
                        .Connection = BOS.Connection()
                        ' Net quantity per date, on or after the document date, from all other
                        ' documents, oldest first. Adding these to the starting balance must never
                        ' go below zero. With a start of 4 and dates netting -3 then -2, the sum
                        ' goes to 1 and then -1, and the delete is refused naming the second date.
                        .CommandText = " SELECT ISNULL(SUM(H.fQTY * (CASE H.fDBCR WHEN 0 THEN -1 ELSE 1 END)),0) AS REM " & _
                                       "      , H.fDATE, M.fMTCODE " & _
                                       " FROM QWHI AS H JOIN MATERIALS AS M ON M.fMTID = H.fMTID " & _
                                       " WHERE H.fMTID = @MTID AND H.fFADEPARTMENT = @Department AND H.fEMPLID = @EmplID " & _
                                       "   AND H.fBASE <> @DocISN AND H.fDATE >= @Date " & _
                                       " GROUP BY H.fDATE, M.fMTCODE, H.fFADEPARTMENT, H.fEMPLID  " & _
                                       " ORDER BY H.fDATE "

                        With .Parameters
                            .Add("@Date", SqlDbType.SmallDateTime).Value = mBaseDocument.DocDate
                            .Add("@DocISN", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                            .Add("@Department", SqlDbType.NChar, 3)
                            .Add("@EmplID", SqlDbType.Int)
                            .Add("@MTID", SqlDbType.Int)
                        End With
                        ' Only income rows (DbCr True) get the forward walk; expense rows of the
                        ' document had only the same-date check.
                        For Each row As QWHIRow In MTAverageList
                            If row.DbCr Then
                                'There is income of this material
                                BOS.CS().GetMTRemByDepAndEmpl(row.Department, row.MTID, row.EmplID, mBaseDocument.DocDate, CostSumm, RemQTY)

                                .Parameters("@MTID").Value = row.MTID
                                .Parameters("@Department").Value = row.Department
                                .Parameters("@EmplID").Value = row.EmplID
                                ' The running sum restarts for each income row, so balances of
                                ' different material, department and employee combinations are
                                ' never added together.
                                SummQTY = 0
                                Using reader As SqlDataReader = .ExecuteReader
                                    Dim fDateOrdinal, RemOrdinal, fMTCodeOrdinal As Integer
                                    With reader
                                        fDateOrdinal = .GetOrdinal("fDATE")
                                        RemOrdinal = .GetOrdinal("REM")
                                        fMTCodeOrdinal = .GetOrdinal("fMTCODE")
                                        While .Read
                                            SummQTY += .GetDecimal(RemOrdinal)
                                            Dim Code As String = .GetString(fMTCodeOrdinal)
                                            Dim IncomeDate As Date = .GetDateTime(fDateOrdinal)
                                            If RemQTY + SummQTY < 0 Then Throw New ASException(String.Format(Resources.Resources.QWEngineInvalidNegativeQTY, RemQTY + SummQTY, String.Format("{0},  {1}", row.Department, row.EmplCode), Code, IncomeDate.FormatDDMMYY))
                                        End While
                                    End With
                                End Using
                            End If
                        Next
                    End With
                End Using

                'Checking for FIFO and LIFO flows of MT
                If MTFIFOLIFOList.Count > 0 AndAlso modDocs.ExistISNInPartyTable(Me.BOS, LocalDocument.ISN, False) AndAlso modDocs.ExistOperationsWithParty(Me.BOS, LocalDocument.ISN, False) Then
                    'In case of income document exists expenses with other methods then raise an error
                    If bForDraftMode Then
                        ' Rows with other methods in the same party document are blocked once the
                        ' document's parties have been used by other operations, with the same
                        ' message as the branch without average rows.
                        Throw New ASException(String.Format(Resources.Resources.PartyExistsOperationsForDraft, "(" & Me.BOS.CS().GetPartyDocDescription(LocalDocument.DocType, LocalDocument.DocNum) & ", " & Core.Resources.DateShort & " " & LocalDocument.DocDate.FormatDDMMYY & ")"))
                    Else
                        Throw New ASException(String.Format(Resources.Resources.PartyExistsOperations, "(" & Me.BOS.CS().GetPartyDocDescription(LocalDocument.DocType, LocalDocument.DocNum) & ", " & Core.Resources.DateShort & " " & LocalDocument.DocDate.FormatDDMMYY & ")"))
                    End If
                End If
            End If
        ElseIf LocalDocument.DocType = DocumentType.QWMoveDoc AndAlso Not LocalDocument.IsDraft Then
            ' A move document that is not a draft is checked by DeleteQWMoveTrans; a draft move
            ' skips every check and goes straight to the deletes.
            DeleteQWMoveTrans()
        ElseIf MTAverageList.Count > 0 Then
            Dim resultIsTrue As Boolean
            ' Any other document with method "5" rows needs only the same-date income and expense
            ' check for each of those rows.
            For Each Row As QWHIRow In MTAverageList
                'Cheking whether the expense and income of the same material occur one date in one department simultaneously. This condition is contravened only in case of average method of calculating of prices.
                Dim IncomeDocISN, ExpenseDocISN As Guid
                resultIsTrue = modDocs.ExistIncomeAndExpenseForDepAndEmpl(BOS, mBaseDocument.ISN, mBaseDocument.DocDate, Row.MTID, Row.Department, Row.EmplID, ExpenseDocISN, IncomeDocISN)
                If resultIsTrue Then Throw New ASException(String.Format(Resources.Resources.ExistInputAndOutputForMTAndDep, Row.MTCode, Row.EmplCode, Row.Department, mBaseDocument.DocDate.FormatDDMMYY, BOS.CS().GetDocumentDescription(IncomeDocISN, DocumentDescriptionMode.TypeDateNum), BOS.CS().GetDocumentDescription(ExpenseDocISN, DocumentDescriptionMode.TypeDateNum)))
            Next
        End If

        ' Both procedures run on one command. The @ISN added for the first call stays for the
        ' second, which also fills @RowCount. Result is True only when asp_deleteQWHIRow reports
        ' at least one row.
        Using com As New SqlCommand
            With com
                .Connection = BOS.Connection
                .CommandType = CommandType.StoredProcedure

                .CommandText = "asp_deleteQWExpDraftList"
                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                .ExecuteNonQuery()

                .CommandText = "asp_deleteQWHIRow"
                .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output

                .ExecuteNonQuery()
                Result = CInt(.Parameters("@RowCount").Value) > 0
            End With
        End Using

        Return Result
    End Function


    ''' <summary>
    ''' Checks that undoing a move document leaves no negative balance on the receiving side. First,
    ''' method "5" income rows are checked for recorded expenses. Then every income party is
    ''' checked, either as a whole or date by date.
    ''' </summary>
    Private Sub DeleteQWMoveTrans()
        Dim QTY As Decimal
        Dim ExpenseDocISN As Guid
        Dim IncomeRows As IList(Of MTEngine.PartyRow)
        Dim ExpenseDepCode As String = ""
        Dim CheckNegativeroHI As New List(Of KeyValuePair(Of Decimal, Date))
        Dim Check As Boolean = True
        Dim OrdinalMTCode, OrdinalMTID, OrdinalEmplID, OrdinalDepartment As Integer
        Dim QWHIISNList As New List(Of QWHIRow)

        Using com As New SqlCommand
            With com
                .Connection = BOS.Connection
                ' Income rows of this document whose material uses method "5". Each one blocks the
                ' delete if expenses exist for the same material, department and employee.
                .CommandText = " SELECT M.fMTCODE, M.fMTID, H.fEMPLID, H.fFADEPARTMENT " & _
                               " FROM QWHI AS H JOIN MATERIALS AS M " & _
                               "                  ON H.fMTID = M.fMTID " & _
                               " WHERE H.fBASE = @ISN AND H.fDBCR = 1 " & _
                               "   AND M.fEXPMETHOD = '5'"
                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                Using ra As SqlDataReader = .ExecuteReader
                    With ra
                        OrdinalMTCode = .GetOrdinal("fMTCODE")
                        OrdinalMTID = .GetOrdinal("fMTID")
                        OrdinalEmplID = .GetOrdinal("fEMPLID")
                        OrdinalDepartment = .GetOrdinal("fFADEPARTMENT")
                        While ra.Read
                            Dim row As New QWHIRow
                            With row
                                .Department = ra.GetString(OrdinalDepartment)
                                .MTID = ra.GetInt32(OrdinalMTID)
                                .MTCode = ra.GetString(OrdinalMTCode)
                                .EmplID = ra.GetInt32(OrdinalEmplID)
                                QWHIISNList.Add(row)
                            End With
                        End While
                    End With
                End Using
            End With
        End Using

        'QWHI's rows where income is deleting and MTID = avarage schema
        If QWHIISNList.Count > 0 Then
            Dim EmployeeCode As String = ""
            ' The employee code of the first row is used in the message for every row.
            Dim objEmpl As EmployeesCacheRow = BOS.Cache.Employees().GetEmployeeByID(QWHIISNList(0).EmplID, True)
            If objEmpl IsNot Nothing Then EmployeeCode = objEmpl.EmployeeCode.Trim

            For Each row As QWHIRow In QWHIISNList
                If modDocs.ExistExpensesForDepAndEmpl(BOS, mBaseDocument.ISN, mBaseDocument.DocDate, row.MTID, row.Department, row.EmplID, ExpenseDocISN) Then
                    Throw New ASException(String.Format(Resources.Resources.ExistOutputForMTAndDep, row.MTCode, EmployeeCode, row.Department, BOS.CS().GetDocumentDescription(ExpenseDocISN, DocumentDescriptionMode.TypeDateNum)))
                End If
            Next
        End If

        ' Also returns, through ExpenseDepCode, the department of the income rows, which scopes
        ' every balance query below.
        IncomeRows = GetQWMoveDocIncomeRows(mBaseDocument.ISN, ExpenseDepCode)
        ' Check stays True only when every income row has party row -1, including when there are
        ' no rows. Any other row number switches to the per-row, per-date check.
        For Each row As MTEngine.PartyRow In IncomeRows
            If row.Row <> -1 Then
                Check = False
                Exit For
            End If
        Next

        With mBaseDocument
            Dim objEmployee As Employee
            Dim objMaterial As Material
            If Check Then
                'Parties of average schema
                Dim NegativeMTID As Integer = -1
                Using com As New SqlCommand
                    With com
                        .Connection = BOS.Connection()
                        ' Net quantity of each income party in the receiving department for
                        ' EmplIDRespIn, taken from all other documents. The first negative total
                        ' stops the loop and keeps its quantity and material for the error.
                        .CommandText = " SELECT isnull(SUM(fQTY * (CASE fDBCR WHEN 0 then -1 ELSE 1 END)),0) AS QTY " & _
                                       " FROM QWHI " & _
                                       " WHERE fFADEPARTMENT = @Department AND fEMPLID = @EmplID " & _
                                       "   AND fPARTYBASE = @PartyBase AND fBASE <> @DocISN "
                        .Parameters.Add("@DocISN", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                        ' Added without a value and set for each income row inside the loop.
                        .Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier)
                        .Parameters.Add("@Department", SqlDbType.NChar, 3).Value = ExpenseDepCode
                        .Parameters.Add("@EmplID", SqlDbType.Int).Value = mBaseDocument.EmplIDRespIn

                        For Each row As MTEngine.PartyRow In IncomeRows
                            .Parameters("@PartyBase").Value = row.Base
                            Using r As SqlDataReader = .ExecuteReader
                                If r.Read AndAlso r.GetDecimal(r.GetOrdinal("QTY")) < 0 Then
                                    QTY = r.GetDecimal(r.GetOrdinal("QTY"))
                                    NegativeMTID = row.MTID
                                    Exit For
                                End If
                            End Using
                        Next
                    End With
                End Using

                ' The message names the receiving department, the EmplIDRespIn employee, the
                ' material of the first negative party and the document date.
                If NegativeMTID <> -1 Then
                    objEmployee = Nothing
                    objMaterial = Nothing
                    Throw New ASException(String.Format(Resources.Resources.QWEngineInvalidNegativeQTY, QTY, String.Format("{0},  {1}", ExpenseDepCode, modDocs.GetEmployeeCodeFromEmployeeID(BOS, mBaseDocument.EmplIDRespIn, objEmployee)), modDocs.GetMaterialCodeFromMaterialID(BOS, NegativeMTID, objMaterial), mBaseDocument.DocDate.FormatDDMMYY))
                End If

            Else

                For Each row As MTEngine.PartyRow In IncomeRows
                    ' Cleared for each party row, so that dates of different rows are not summed
                    ' together.
                    CheckNegativeroHI.Clear()
                    'If Row is take material on FIFO LIFO schema cost
                    Using comm As New SqlCommand
                        With comm
                            .Connection = BOS.Connection
                            ' Opening balance of this party row before the document date. An
                            ' aggregate without GROUP BY always yields one row, so QTY is
                            ' refreshed for every party row.
                            .CommandText = " SELECT  ISNULL(SUM(fQTY * (CASE fDBCR WHEN 0 then -1 ELSE 1 END)),0) AS QTY " & _
                                           " FROM QWHI " & _
                                           " WHERE fFADEPARTMENT = @Department AND fMTID = @MTID " & _
                                           "   AND fPARTYBASE = @PartyBase AND fPARTYROW = @PartyRow " & _
                                           "   AND fDATE < @Date " & _
                                           " AND fEMPLID = @EmplID "
                            With .Parameters
                                .Add("@Date", SqlDbType.SmallDateTime).Value = mBaseDocument.DocDate
                                .Add("@MTID", SqlDbType.Int).Value = row.MTID
                                .Add("@Department", SqlDbType.NChar, 3).Value = ExpenseDepCode
                                .Add("@EmplID", SqlDbType.Int).Value = mBaseDocument.EmplIDRespIn
                                .Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = row.Base
                                .Add("@PartyRow", SqlDbType.Int).Value = row.Row
                            End With

                            Using r As SqlDataReader = .ExecuteReader
                                If r.Read Then QTY = r.GetDecimal(r.GetOrdinal("QTY"))
                            End Using
                        End With
                    End Using

                    Using com As New SqlCommand
                        com.Connection = BOS.Connection()
                        ' Net quantity per later date from other documents, added in date order to
                        ' the opening balance. With an opening of 6 and later dates netting -4
                        ' then -3, the total reaches 2 and then -1, and the error names the second
                        ' date.
                        com.CommandText = " SELECT  fDATE, isnull(SUM(fQTY * (CASE fDBCR WHEN 0 then -1 ELSE 1 END)),0) AS QTY " & _
                                       " FROM QWHI " & _
                                       " WHERE fFADEPARTMENT = @Department AND fMTID = @MTID " & _
                                       "   AND fPARTYBASE = @PartyBase AND fPARTYROW = @PartyRow " & _
                                       "   AND fDATE >= @Date AND fEMPLID = @EmplID AND fBASE <> @ISN " & _
                                       " GROUP by fDATE " & _
                                       " ORDER BY fDATE "
                        With com.Parameters
                            .Add("@ISN", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                            .Add("@Date", SqlDbType.SmallDateTime).Value = mBaseDocument.DocDate
                            .Add("@MTID", SqlDbType.Int).Value = row.MTID
                            .Add("@Department", SqlDbType.NChar, 3).Value = ExpenseDepCode
                            .Add("@EmplID", SqlDbType.Int).Value = mBaseDocument.EmplIDRespIn
                            .Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = row.Base
                            .Add("@PartyRow", SqlDbType.Int).Value = row.Row
                        End With
                        Using r As SqlDataReader = com.ExecuteReader
                            While r.Read
                                CheckNegativeroHI.Add(New KeyValuePair(Of Decimal, Date)(r.GetDecimal(r.GetOrdinal("QTY")), r.GetDateTime(r.GetOrdinal("fDATE"))))
                            End While
                        End Using

                        For Each Keys As KeyValuePair(Of Decimal, Date) In CheckNegativeroHI
                            QTY += Keys.Key
                            If QTY < 0 Then
                                objEmployee = Nothing
                                objMaterial = Nothing
                                Throw New ASException(String.Format(Resources.Resources.QWEngineInvalidNegativeQTY, QTY, String.Format("{0},  {1}", ExpenseDepCode, modDocs.GetEmployeeCodeFromEmployeeID(BOS, mBaseDocument.EmplIDRespIn, objEmployee)), modDocs.GetMaterialCodeFromMaterialID(BOS, row.MTID, objMaterial), Keys.Value.FormatDDMMYY))
                            End If
                        Next
                    End Using
                Next
            End If

        End With
    End Sub


    ''' <summary>
    ''' QWEngine.GetDocMTLIST(ByRef MTAverageList As List(Of QWHIRow)
    ''' </summary>
    ''' <param name="MTAverageList">Return list QWHI rows where material pricing method type Average</param>
    ''' <param name="MTFIFOLIFOList"> Return list QWHI rows where material pricing method type FIFO or LIFO</param>
    Private Sub GetDocMTLIST(ByRef MTAverageList As List(Of QWHIRow), ByRef MTFIFOLIFOList As List(Of QWHIRow))
        ' Reads every QWHI row of this document with its material's expense method and employee
        ' code; the inner joins drop rows without a matching material or employee. Method "5" rows
        ' are appended to MTAverageList and all others to MTFIFOLIFOList. The lists are appended
        ' to, not cleared.
        Dim OrderDBCROrdinal, OrderExpOrdinal, OrdinalMTCode, OrdinalMTID, OrdinalEmplID, OrderDepartmentOrdinal, OrdinalEmplCode As Integer
        Using com As New SqlCommand
            com.Connection = BOS.Connection
            com.CommandTimeout = BOS.ReportQueryTimeout
            com.CommandText = "SELECT H.fPARTYBASE, H.fPARTYROW, M.fMTCODE, M.fMTID, H.fEMPLID " & _
                "     , H.fFADEPARTMENT, M.fEXPMETHOD, H.fDBCR, E.fEMPLCODE" & _
                " FROM QWHI AS H JOIN MATERIALS AS M " & _
                "                 ON H.fMTID = M.fMTID " & _
                " JOIN EMPLOYEES AS E ON E.fEMPLID = H.fEMPLID" & _
                " WHERE H.fBASE = @ISN "
            With com.Parameters
                .Add("@ISN", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
            End With

            Using ra As SqlDataReader = com.ExecuteReader
                With ra
                    OrderDBCROrdinal = .GetOrdinal("fDBCR")
                    .GetOrdinal("fPARTYBASE")
                    .GetOrdinal("fPARTYROW")
                    OrderExpOrdinal = .GetOrdinal("fEXPMETHOD")
                    OrdinalMTCode = .GetOrdinal("fMTCODE")
                    OrdinalMTID = .GetOrdinal("fMTID")
                    OrdinalEmplID = .GetOrdinal("fEMPLID")
                    OrdinalEmplCode = .GetOrdinal("fEMPLCODE")
                    OrderDepartmentOrdinal = .GetOrdinal("fFADEPARTMENT")

                    While ra.Read
                        If .GetString(OrderExpOrdinal) = "5" Then
                            Dim row As New QWHIRow
                            With row
                                .DbCr = ra.GetBoolean(OrderDBCROrdinal)
                                .Department = ra.GetString(OrderDepartmentOrdinal)
                                .MTID = ra.GetInt32(OrdinalMTID)
                                .MTCode = ra.GetString(OrdinalMTCode)
                                .EmplID = ra.GetInt32(OrdinalEmplID)
                                .EmplCode = ra.GetString(OrdinalEmplCode)
                                MTAverageList.Add(row)
                            End With
                        Else
                            Dim row As New QWHIRow
                            With row
                                .DbCr = ra.GetBoolean(OrderDBCROrdinal)
                                .Department = ra.GetString(OrderDepartmentOrdinal)
                                .MTID = ra.GetInt32(OrdinalMTID)
                                .MTCode = ra.GetString(OrdinalMTCode)
                                .EmplID = ra.GetInt32(OrdinalEmplID)
                                .EmplCode = ra.GetString(OrdinalEmplCode)
                                MTFIFOLIFOList.Add(row)
                            End With
                        End If

                    End While
                End With
            End Using
        End Using
    End Sub

    #End Region

    #Region " UpdateQWHIRows - To convert draft into a real document Or to modify a real document QW party "
    ''' <summary>
    ''' Updating data in table QWHIRow (_QWHI_) in case of party document
    ''' </summary>
    Protected Friend Sub UpdateQWHIRows(ByVal PartnerID As Integer, ByVal OtherCorObject As String)
        ' Sends the document's ISN, number, comment and current user, together with the partner
        ' and other corresponding object, to asp_updateQWHIRow. The overload without arguments
        ' carries only the first four.
        Using com As New SqlCommand
            With com
                .Connection = BOS.Connection()
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_updateQWHIRow"
                With .Parameters
                    .Add("@Base", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                    .Add("@DocNum", SqlDbType.NVarChar, 13).Value = mBaseDocument.DocNum
                    .Add("@Comment", SqlDbType.NVarChar, 255).Value = mBaseDocument.Comment
                    .Add("@UserID", SqlDbType.SmallInt).Value = BOS.ConnectionManager.UserId
                    .Add("@PartIdCorObject", SqlDbType.Int).Value = PartnerID
                    .Add("@OtherCorObject", SqlDbType.NVarChar, 12).Value = OtherCorObject
                End With
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Updating partner ID in QWPARTIES
    ''' </summary>
    ''' <remarks>Used in Transactional framework</remarks>
    Protected Friend Sub UpdateQWParty(ByVal PartnerID As Integer, ByVal PartyRow As Integer)
        Using com As New SqlCommand
            With com
                .Connection = BOS.Connection()
                ' Matches by the global party key, so every party row linked to this document and
                ' row number gets the new partner, including rows whose own fPARTYBASE differs.
                .CommandText = " UPDATE QWPARTIES " & _
                               " SET fPARTID = @PartID " & _
                               " WHERE fGLOBALPARTYBASE = @PartyBase AND fGLOBALPARTYROW = @PartyRow"
                .Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                .Parameters.Add("@PartyRow", SqlDbType.Int).Value = PartyRow
                .Parameters.Add("@PartID", SqlDbType.Int).Value = PartnerID
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    Protected Friend Sub UpdateQWHIRows()
        Using com As New SqlCommand
            With com
                .Connection = BOS.Connection
                ' Rewrites only number, comment and user on all QWHI rows of the document; partner
                ' fields, quantities and sums stay as stored.
                .CommandText = "UPDATE QWHI " &
                               "SET fDOCNUM = @DocNum , " &
                               "fCOMMENT = @Comment , " &
                               "fUSERID = @UserID " &
                               " WHERE fBASE = @Base "
                .Parameters.Add("@Base", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                .Parameters.Add("@DocNum", SqlDbType.NVarChar, 13).Value = mBaseDocument.DocNum
                .Parameters.Add("@Comment", SqlDbType.NVarChar, 255).Value = mBaseDocument.Comment
                .Parameters.Add("@UserID", SqlDbType.SmallInt).Value = BOS.ConnectionManager.UserId
                .ExecuteNonQuery()
            End With
        End Using
    End Sub
    #End Region

    #Region "Common Functions"
    ''' <summary>
    ''' Checking values of params for existing transactions by FADepartment and Currency code. This checking is necessary because enternal qw transactions are not validated by CopyFirmContent procedure
    ''' </summary>
    ''' <param name="FADepartment">Code of FADepartment</param>
    ''' <param name="Curr">Code of Currency</param>
    Protected Friend Sub CheckParamValues(ByVal FADepartment As String, ByVal Curr As String)
        ' Blank or whitespace codes are not checked. A non-blank code missing from the cache is
        ' refused, with the trimmed code in the message.
        If Not String.IsNullOrWhiteSpace(Curr) Then
            Dim currObj As Core.Directories.CurrencyRow = BOS.Cache.Currencies().GetCurrencyByCode(Curr, True)
            If currObj Is Nothing Then Throw New ASException(String.Format(Core.Resources.CurrMTHiNotExist, Curr.Trim))
        End If
        If Not String.IsNullOrWhiteSpace(FADepartment) Then
            Dim fADepartmentObj As FADepartmentsCacheRow = BOS.Cache.FADepartments().GetFADepartmentByCode(FADepartment, True, True)
            If fADepartmentObj Is Nothing Then Throw New ASException(String.Format(Resources.Resources.FADepartmentNotExist, FADepartment.Trim))
        End If
    End Sub


    Private Function GetPartiesPartnerID(ByVal Base As Guid) As Integer
        Dim PartnerID As Integer
        Using Com1 As New SqlCommand
            With Com1
                .Connection = BOS.Connection()
                ' When several rows share the base, TOP(1) without ORDER BY leaves the choice of
                ' row to the server. With no row at all, ExecuteScalar returns Nothing and CInt
                ' turns it into 0.
                .CommandText = " SELECT TOP(1) fPARTID FROM PARTIES " & _
                               " WHERE fPARTYBASE = @Base "
                With .Parameters
                    .Add("@Base", SqlDbType.UniqueIdentifier).Value = Base
                End With
                PartnerID = CInt(.ExecuteScalar)
            End With
        End Using
        Return PartnerID
    End Function

    #End Region

    #Region " QWMopveDoc "

    Private Function GetQWMoveDocIncomeRows(ISN As Guid, ByRef DepartmentIn As String) As List(Of MTEngine.PartyRow)

        Dim SeekKey As MTEngine.PartyRow
        Dim IncomeQWMoveDocList As New List(Of MTEngine.PartyRow)
        ' Reads the income rows (fDBCR = 1) of the given document with material, party key and
        ' quantity. DepartmentIn is reset to empty and then taken from the first row with a
        ' non-blank department, so an empty result leaves it empty.
        DepartmentIn = ""
        Dim PartyBaseOrdinal, PartyRowOrdinal, MTIDOrdinal As Integer

        Using com As New SqlCommand
            With com
                .Connection = BOS.Connection
                .CommandTimeout = BOS.ReportQueryTimeout
                .CommandText = "SELECT  fMTID, fPARTYBASE, fPARTYROW, fFADEPARTMENT, fQTY " & _
                    "FROM QWHI " & _
                    "WHERE fBASE = @ISN AND fDBCR = 1"

                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN

                Using r As SqlDataReader = .ExecuteReader
                    With r
                        PartyBaseOrdinal = .GetOrdinal("fPARTYBASE")
                        PartyRowOrdinal = .GetOrdinal("fPARTYROW")
                        MTIDOrdinal = .GetOrdinal("fMTID")
                        Dim FADepOrdinal As Integer = .GetOrdinal("fFADEPARTMENT")
                        Dim QTYOrdinal As Integer = .GetOrdinal("fQTY")
                        While .Read
                            SeekKey = New MTEngine.PartyRow

                            SeekKey.MTID = .GetInt32(MTIDOrdinal)
                            SeekKey.Base = .GetGuid(PartyBaseOrdinal)
                            SeekKey.Row = .GetInt32(PartyRowOrdinal)
                            SeekKey.Qty = .GetDecimal(QTYOrdinal)

                            If String.IsNullOrWhiteSpace(DepartmentIn) Then DepartmentIn = .GetString(FADepOrdinal)

                            IncomeQWMoveDocList.Add(SeekKey)
                        End While
                    End With
                End Using

            End With
        End Using

        Return IncomeQWMoveDocList

    End Function
    #End Region

    #Region " QW Predicates "
    Private Function FindRowInList(xRow As PartyRowShort) As Boolean
        ' Matches against the key held in mPartyBase and mPartyRow. A predicate given to
        ' List.FindAll receives only the element, so the key has to come from these fields.
        Return (xRow.PartyBase = mPartyBase AndAlso xRow.PartyRow = mPartyRow)
    End Function

    Private Function FindZeroQtyInList(xRow As MTEngine.PartyRow) As Boolean
        ' Only an exact zero matches, so rows with a negative ExpQty stay in the list.
        Return xRow.ExpQty = Decimal.Zero
    End Function

    #End Region

End Class
End Namespace
