Imports QuataVik.Accountant.BusinessObjects.Helpers
Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core

Namespace Engines

    ''' <summary>
    ''' Posts the stock side of one document and can later remove it again. Lots go to PARTIES,
    ''' movements to MTHI and sales to SALES. Every writer (Income, IncomeForMove, OverheadExpense,
    ''' VATCorrection, Expense and the sale methods) runs its checks first and writes afterwards.
    ''' Each row it writes takes the current mTransNum, which then advances. DeleteTrans reverses a
    ''' posting: it first proves that later operations keep their stock and cost, then removes the
    ''' rows and reopens lots. Expense fills the Exp fields of PartyRow objects, and IncomeForMove
    ''' reads the same fields from the list it is given.
    ''' </summary>
    Public Class MTEngine

        ''' <summary>
        ''' Gives every method its connection, caches, current user id, report timeout and the
        ''' ArchivationMode flag. Each command in this class takes its Connection from here and sets
        ''' nothing else about the session.
        ''' </summary>
        Protected BOS As BusinessObjectsServer

#Region " . Factory functions and constructor . "
        Private mRowsUB As Integer
        ''' <summary>
        ''' Trans number for the next row this engine writes for the document. Every write method
        ''' passes it and then increments it, so rows of one posting are numbered 1, 2, 3 and so on
        ''' in write order.
        ''' </summary>
        Private mTransNum As Short
        Private mBaseDocument As Document

        ''' <summary>
        ''' mBaseDocument is the document every row is booked under. Its date, order number, number
        ''' and ISN are stamped on each row written.
        ''' </summary>
        Protected Friend Sub New(BOS As BusinessObjectsServer, Document As Document)
            Me.BOS = BOS
            mBaseDocument = Document
            mRowsUB = -1
            ' Trans numbering starts at the same value that Initialize later restores, so the
            ' first row of every pass is numbered 1.
            mTransNum = 1
        End Sub
        ''' <summary>
        ''' Resets only the counter. mBaseDocument, the list of lots picked by hand and the lookup
        ''' fields keep their values, so the same engine can write the document's rows again from
        ''' Trans 1.
        ''' </summary>
        Public Sub Initialize()
            ' Restarts numbering at 1, e.g. before the document's rows are written again.
            mTransNum = 1
        End Sub


#End Region

        ''' <summary>
        ''' Creates or updates the PARTIES row for a lot. For method "5", all receipts of a material
        ''' share one lot with row -2. For other methods the lot key comes in through PartyBase and
        ''' PartyRow. The lot and global lot keys are returned ByRef.
        ''' </summary>
        Protected Friend Sub CreateParty(MTID As Integer, IncomeDate As Date, PartnerID As Integer, Cost As Decimal,
                                         CostVAT As Decimal, VAT As Boolean, ByRef PartyBase As Guid, ByRef PartyRow As Integer,
                                         ByRef GlobalPartyBase As Guid, ByRef GlobalPartyRow As Integer)

            ' Action 0 reuses the existing shared lot without writing, 1 adds a lot and 2 edits an
            ' existing one.
            Dim Action As Short = 0
            ' The method comes from the material cache, not from a parameter. CreateParty
            ' therefore always follows the material's current setting, while VATCorrection and
            ' Expense accept a method from their callers.
            Dim ExpMethod As String = BOS.Cache.Materials().GetMaterialByID(MTID, True).ExpenseMethod
            ' One command serves both the lookup and the write. Its type starts as text and
            ' switches to stored procedure only after the lookup parameters are cleared, so the
            ' two phases never share parameter values.
            Using SQLComm = New SqlCommand
                With SQLComm
                    .Connection = BOS.Connection

                    If ExpMethod = "5" Then
                        ' Asked before the reader opens, because it decides whether an existing
                        ' row -2 may be reused.
                        Dim ExistPartiesRowForAverage As Boolean = BOS.CS().ExistPartiesRowForAverage(MTID, True)

                        ' Only the first returned row is read. If several rows with row -2 exist
                        ' for the material, the one the server happens to return first supplies
                        ' the key.
                        .CommandText = " SELECT fPARTYBASE FROM PARTIES " &
                                       " WHERE fMTID = @MTID AND fPARTYROW = -2 "

                        .Parameters.Add("@MTID", SqlDbType.Int).Value = MTID

                        ' This Using closes the reader before asp_addParty runs on the same
                        ' connection. Without multiple active result sets, ADO.NET refuses a
                        ' second command on a connection while a reader on it is still open.
                        Using SqlReader As SqlDataReader = .ExecuteReader()
                            If SqlReader.Read() Then
                                ' An existing row -2 is reused only when ExistPartiesRowForAverage
                                ' confirms it. Otherwise a new lot key is generated and added.
                                If Not ExistPartiesRowForAverage Then
                                    PartyBase = Guid.NewGuid()
                                    Action = 1
                                Else
                                    Action = 0
                                    ' Reusing the found key sends this receipt into the existing
                                    ' shared lot with Action 0. No PARTIES row is written and
                                    ' Trans does not move for this call.
                                    PartyBase = SqlReader.GetGuid(SqlReader.GetOrdinal("fPARTYBASE"))
                                End If
                            Else
                                ' The material has no shared lot yet, so a fresh key is made and
                                ' the lot is added below with row -2 and an open expiry.
                                Action = 1
                                PartyBase = Guid.NewGuid
                            End If

                        End Using

                        ' For the shared lot, the global lot key is the lot itself.
                        GlobalPartyBase = PartyBase
                        ' Row -2 marks the shared lot of a material. OverheadExpense finds the
                        ' shared lot by this same value, and the import-declaration check in
                        ' DeleteTrans leaves rows with it out of its search.
                        PartyRow = -2
                        GlobalPartyRow = PartyRow

                    Else
                        ' For other methods the caller's lot key decides: an existing lot is
                        ' edited and a missing one is added.
                        .CommandText = " IF EXISTS(SELECT * FROM PARTIES " &
                                       " WHERE fPARTYBASE = @PartyBase AND fPARTYROW = @PartyRow) " &
                                       " SELECT 1 ELSE SELECT 0 "

                        ' On this path PartyBase and PartyRow are inputs taken as the caller
                        ' passed them. They are never reassigned here, so the ByRef values come
                        ' back unchanged.
                        .Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = PartyBase
                        .Parameters.Add("@PartyRow", SqlDbType.Int).Value = PartyRow

                        ' IF EXISTS ... SELECT 1 ELSE SELECT 0 always returns exactly one value,
                        ' so ExecuteScalar yields 1 or 0 and CShort never sees Nothing.
                        If CShort(.ExecuteScalar) > 0 Then
                            Action = 2
                        Else
                            Action = 1
                        End If

                    End If


                    ' Action 0 arises only on the method "5" path when the shared lot is reused.
                    ' The method then returns without writing and without advancing Trans.
                    If Action <> 0 Then

                        ' Cleared because the lookup parameters would clash with the @PartyBase
                        ' and @PartyRow added below for the stored procedure.
                        .Parameters.Clear()

                        .CommandType = CommandType.StoredProcedure
                        ' Both procedures get the common parameters added after this block. Only
                        ' asp_addParty also gets the global key, the open expiry date and the
                        ' expiry document key.
                        Select Case Action
                            Case 1
                                .CommandText = "asp_addParty"
                                ' On the method "5" path these equal the lot's own key and row -2.
                                ' On the other path they are the values the caller passed ByRef,
                                ' still unchanged.
                                .Parameters.Add("@GlobalPartyBase", SqlDbType.UniqueIdentifier).Value = GlobalPartyBase
                                .Parameters.Add("@GlobalPartyRow", SqlDbType.Int).Value = GlobalPartyRow
                                ' A new lot starts open with the maximum operation date as its
                                ' expiry. The date filter in Expense finds it until an expense
                                ' closes it.
                                .Parameters.Add("@ExpiredDate", SqlDbType.SmallDateTime).Value = CommonConstants.maxOPDate
                                ' A new lot takes its global key as its expiry document. Expense
                                ' and ReturnOfSaleMaterial later send a document key under the
                                ' same parameter name to asp_editPartyExpiredDate.
                                .Parameters.Add("@ExpiredDocISN", SqlDbType.UniqueIdentifier).Value = GlobalPartyBase
                            Case 2
                                .CommandText = "asp_editParty"
                            Case 3
                                .CommandText = "asp_editPartyBASE"
                        End Select

                        ' These are added after the Select, so both asp_addParty and asp_editParty
                        ' receive the same key, income date, material, Trans, partner, cost, VAT
                        ' cost and VAT flag.
                        .Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = PartyBase
                        .Parameters.Add("@PartyRow", SqlDbType.Int).Value = PartyRow
                        .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = IncomeDate
                        .Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
                        ' A lot write takes its Trans from the same counter as the MTHI and SALES
                        ' rows. Creating a lot and then booking its receipt gives two consecutive
                        ' numbers, e.g. 1 and 2.
                        .Parameters.Add("@Trans", SqlDbType.SmallInt).Value = mTransNum
                        .Parameters.Add("@PartID", SqlDbType.Int).Value = PartnerID
                        .Parameters.Add("@Cost", SqlDbType.Money).Value = Cost
                        .Parameters.Add("@CostVAT", SqlDbType.Money).Value = CostVAT
                        .Parameters.Add("@VAT", SqlDbType.Bit).Value = VAT
                        .ExecuteNonQuery()
                        ' The counter advances only when a row was written; reusing the shared lot
                        ' leaves it unchanged.
                        mTransNum += CShort(1)
                    End If
                End With
            End Using
        End Sub
        ''' <summary>
        ''' Rewrites the cost and VAT of an existing lot. Trans advances even though no Trans
        ''' parameter is sent.
        ''' </summary>
        Protected Friend Sub UpdateMTPartyCost(Cost As Decimal, CostVAT As Decimal, VAT As Boolean, PartyBase As Guid, PartyRow As Integer)
            ' Uses its own command and sends no date, material or partner. Only the lot key, row,
            ' cost, VAT cost and VAT flag reach asp_editPartyCost, and rows are matched only by
            ' key and row.
            Using SQLCom As New SqlCommand()
                With SQLCom

                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_editPartyCost"

                    With .Parameters
                        .Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = PartyBase
                        .Add("@PartyRow", SqlDbType.Int).Value = PartyRow
                        .Add("@Cost", SqlDbType.Money).Value = Cost
                        .Add("@CostVAT", SqlDbType.Money).Value = CostVAT
                        .Add("@VAT", SqlDbType.Bit).Value = VAT

                    End With

                    .ExecuteNonQuery()
                    mTransNum += CShort(1)

                End With
            End Using
        End Sub

        ''' <summary>
        ''' Removes every PARTIES row keyed by this document's ISN, whatever its row number, and
        ''' then the draft-list rows with the same key. MTHI and SALES rows are left alone;
        ''' DeleteTrans removes those through its procedures.
        ''' </summary>
        Protected Friend Sub DeleteParty()
            Using com = New SqlCommand
                With com
                    .Connection = BOS.Connection
                    .CommandText = " DELETE FROM PARTIES " &
                                   " WHERE fPARTYBASE = @PartyBase "

                    .Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                    .ExecuteNonQuery()

                    ' The second statement reuses the @PartyBase parameter already on the command,
                    ' so only the text changes between the two deletes and both match the same
                    ' key.
                    .CommandText = " DELETE FROM MTEXPDRAFTLIST " &
                                   " WHERE fPARTYBASE = @PartyBase "

                    .ExecuteNonQuery()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Books a receipt of QTY units into a lot. Quantity must be positive, and cost must be
        ''' positive in the document or the other currency. Receipts from a return may carry zero
        ''' cost.
        ''' </summary>
        Protected Friend Sub Income(Storage As String, PartyBase As Guid, PartyRow As Integer, Account As String, Curr As String,
                                    MTID As Integer, QTY As Decimal, CostSumm As Decimal, CostVATSumm As Decimal, CurrCostSumm As Decimal,
                                    GridRow As Integer, PartnerID As Integer, OtherCorObject As String, Opcode As String,
                                    Optional ByVal Summ As Decimal = 0, Optional ByVal VATSumm As Decimal = 0,
                                    Optional ByVal CurSumm As Decimal = 0, Optional ByVal incomeFromReturn As Boolean = False)

            ' Only the material's method and code are used: the method for the guard below and the
            ' code for its message.
            Dim material As MaterialsCacheRow = BOS.Cache.Materials().GetMaterialByID(MTID, True)

            ' Filled by whichever check finds a blocking expense. It is used only to describe that
            ' document in the error message.
            Dim DocISN As Guid
            ' For method "5", a receipt may not go in under existing expenses of the same storage
            ' and account, because those were costed at the old average. A saved document is
            ' checked excluding itself, and a new one from the next date on. Archivation mode
            ' skips this check.
            If material.ExpenseMethod = "5" AndAlso Not BOS.ArchivationMode Then
                ' A saved document is checked by a function that also receives its own ISN. A new
                ' document, which has no rows yet, is checked only by date, from the next date on.
                If mBaseDocument.StoredInDb Then
                    If (modDocs.ExistExpensesForStorageAndAccForDraft(BOS, mBaseDocument.ISN, mBaseDocument.DocDate, MTID, Storage, Account, DocISN)) Then
                        Throw New ASException(String.Format(Resources.Resources.ExistOutputForMTAndAcc, material.MTCode, Account, Storage, BOS.CS().GetDocumentDescription(DocISN, DocumentDescriptionMode.TypeDateNum)))
                    End If
                Else
                    If (modDocs.ExistExpensesForStorageAndAccFromNextDate(BOS, mBaseDocument.DocDate, MTID, Storage, Account, DocISN)) Then
                        Throw New ASException(String.Format(Resources.Resources.ExistOutputForMTAndAcc, material.MTCode, Account, Storage, BOS.CS().GetDocumentDescription(DocISN, DocumentDescriptionMode.TypeDateNum)))
                    End If
                End If
            End If

            ' Rounding comes before the checks, so e.g. 0.004 becomes 0.00 and fails the amount
            ' check.
            CostSumm = CostSumm.RoundAs(2)
            CurrCostSumm = CurrCostSumm.RoundAs(2)
            CostVATSumm = CostVATSumm.RoundAs(2)

            ' The check fails only when both the document amount and the other-currency amount are
            ' zero or less. For example, CostSumm 0.00 with CurrCostSumm 12.50 passes. A receipt
            ' from a return skips the check entirely and may carry zero cost.
            If Not incomeFromReturn AndAlso CostSumm <= 0 AndAlso CurrCostSumm <= 0 Then
                Throw New ASException(Core.Resources.ValidateAmountGTZero)
            End If

            ' The amount check runs first. A receipt with zero quantity and zero cost therefore
            ' reports the amount error, not the quantity error.
            If QTY <= 0 Then
                Throw New ASException(Resources.Resources.ValidateQuantIsPositive)
            End If

            ' Each receipt is one asp_addMTHIRow call with a fresh command, so no parameter state
            ' carries over from other writes.
            Using SqlComm As New SqlCommand
                With SqlComm
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_addMTHIRow"

                    With .Parameters
                        .Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = PartyBase
                        .Add("@PartyRow", SqlDbType.Int).Value = PartyRow
                        .Add("@Date", SqlDbType.SmallDateTime).Value = mBaseDocument.DocDate
                        .Add("@OrderNum", SqlDbType.Int).Value = mBaseDocument.DocOrderNum
                        .Add("@MTID", SqlDbType.Int).Value = MTID
                        .Add("@Storage", SqlDbType.NChar, 3).Value = Storage
                        .Add("@Acc", SqlDbType.NVarChar, 12).Value = Account
                        .Add("@Analytic1", SqlDbType.NVarChar, 12).Value = mBaseDocument.AnalyticGroup1
                        .Add("@Analytic2", SqlDbType.NVarChar, 12).Value = mBaseDocument.AnalyticGroup2
                        ' Quantity goes through a money parameter, so it is stored with at most
                        ' four decimal places, the precision of SQL Server money.
                        .Add("@Qty", SqlDbType.Money).Value = QTY
                        .Add("@CostSumm", SqlDbType.Money).Value = CostSumm
                        .Add("@CostVATSumm", SqlDbType.Money).Value = CostVATSumm
                        ' The sale amounts of a receipt default to zero. A caller that leaves out
                        ' the optional arguments writes a row that carries only cost, VAT cost and
                        ' the other-currency cost.
                        .Add("@Summ", SqlDbType.Money).Value = Summ
                        .Add("@VATSumm", SqlDbType.Money).Value = VATSumm
                        .Add("@Cur", SqlDbType.NChar, 3).Value = Curr
                        .Add("@CurCostSumm", SqlDbType.Money).Value = CurrCostSumm
                        .Add("@CurSumm", SqlDbType.Money).Value = CurSumm
                        ' True marks an incoming row. Every balance query here counts fDBCR 0 as
                        ' negative and 1 as positive.
                        .Add("@DBCR", SqlDbType.Bit).Value = True

                        ' fBASE ties the row to this document. GetDocMTLIST and both
                        ' UpdateMTHIRows overloads find the document's rows by this value.
                        .Add("@BASE", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                        .Add("@Trans", SqlDbType.SmallInt).Value = mTransNum
                        ' The document's grid row is stored as-is. IncomeForMove instead stores
                        ' the grid row plus 15000 for the receiving side of a move.
                        .Add("@RowID", SqlDbType.Int).Value = GridRow
                        .Add("@DocNum", SqlDbType.NVarChar, 13).Value = mBaseDocument.DocNum
                        .Add("@Comment", SqlDbType.NVarChar, 255).Value = mBaseDocument.Comment
                        .Add("@UserID", SqlDbType.SmallInt).Value = BOS.ConnectionManager.UserId

                        .Add("@Op", SqlDbType.Char, 1).Value = Opcode
                        ' The partner is stored on the row. UpdateMTHIRows with arguments can
                        ' later overwrite it, and OtherCorObject, on every row of the document.
                        .Add("@PartIdCorObject", SqlDbType.Int).Value = PartnerID
                        .Add("@OtherCorObject", SqlDbType.NVarChar, 12).Value = OtherCorObject

                    End With

                    .ExecuteNonQuery()
                    ' The counter moves only after ExecuteNonQuery returns. A throw from the
                    ' write, or from any check before it, leaves Trans where it was.
                    mTransNum += CShort(1)

                End With

            End Using
        End Sub

        ''' <summary>
        ''' Receiving side of a move. Writes one incoming row per source lot that gave stock, at
        ''' that lot's cost and VAT, so the stock keeps its lot at the new storage.
        ''' </summary>
        Protected Friend Sub IncomeForMove(Storage As String, MTID As Integer, SyntAcc As String, GridRow As Integer, OtherCorObject As String,
                                           Opcode As String, PartiesListForStore As List(Of PartyRow))

            ' Only the material's method and code are used: the method for the guard and the code
            ' in its message.
            Dim material As MaterialsCacheRow = BOS.Cache.Materials().GetMaterialByID(MTID, True)

            Dim DocISN As Guid

            ' This is the same method "5" guard as in Income, but applied to the account of each
            ' source lot.
            If material.ExpenseMethod = "5" Then
                ' Unlike Income, this guard does not consult BOS.ArchivationMode, so it also runs
                ' in archivation mode. The saved and new branches differ as in Income: a saved
                ' document passes its ISN, a new one only its date.
                If mBaseDocument.StoredInDb Then
                    ' The check pairs the receiving Storage with each source lot's own account,
                    ' not with SyntAcc, even when a non-empty SyntAcc will put the lots onto
                    ' another account below.
                    For Each partyItem In PartiesListForStore
                        ' Lots from which Expense took nothing are skipped both here and in the
                        ' write loop, so they neither block nor produce rows.
                        If partyItem.ExpQty > 0 Then
                            If (modDocs.ExistExpensesForStorageAndAccForDraft(BOS, mBaseDocument.ISN, mBaseDocument.DocDate, MTID, Storage, partyItem.SyntAcc, DocISN)) Then
                                Throw New ASException(String.Format(Resources.Resources.ExistOutputForMTAndAcc, material.MTCode, partyItem.SyntAcc, Storage, BOS.CS().GetDocumentDescription(DocISN, DocumentDescriptionMode.TypeDateNum)))
                            End If
                        End If
                    Next
                Else
                    For Each partyItem In PartiesListForStore
                        If partyItem.ExpQty > 0 Then
                            If (modDocs.ExistExpensesForStorageAndAccFromNextDate(BOS, mBaseDocument.DocDate, MTID, Storage, partyItem.SyntAcc, DocISN)) Then
                                Throw New ASException(String.Format(Resources.Resources.ExistOutputForMTAndAcc, material.MTCode, partyItem.SyntAcc, Storage, BOS.CS().GetDocumentDescription(DocISN, DocumentDescriptionMode.TypeDateNum)))
                            End If
                        End If
                    Next
                End If
            End If

            ' One command serves every lot. All parameters are removed after each row and added
            ' again for the next, so no value leaks from one lot into another.
            Using SqlComm As New SqlCommand
                With SqlComm
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_addMTHIRow"

                    For Each partyItem In PartiesListForStore
                        If partyItem.ExpQty > 0 Then
                            ' The incoming row keeps the source lot's key and row, so the moved
                            ' stock stays in its lot at the new storage. Later expenses there find
                            ' and drain it by that same key and row.
                            .Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = partyItem.Base
                            .Parameters.Add("@PartyRow", SqlDbType.Int).Value = partyItem.Row
                            .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = mBaseDocument.DocDate
                            .Parameters.Add("@OrderNum", SqlDbType.Int).Value = mBaseDocument.DocOrderNum
                            .Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
                            .Parameters.Add("@Storage", SqlDbType.NChar, 3).Value = Storage
                            ' ExpQty is the quantity Expense took from this lot, so the receiving
                            ' side books exactly what the issuing side removed, lot by lot.
                            .Parameters.Add("@Qty", SqlDbType.Money).Value = partyItem.ExpQty
                            .Parameters.Add("@Summ", SqlDbType.Money).Value = 0
                            .Parameters.Add("@VATSumm", SqlDbType.Money).Value = 0
                            ' No currency is passed in. The row takes the value BOS.NCC() returns,
                            ' and CurCostSumm below repeats ExpSumma.
                            .Parameters.Add("@Cur", SqlDbType.NChar, 3).Value = BOS.NCC()
                            .Parameters.Add("@CurSumm", SqlDbType.Money).Value = 0
                            ' An empty SyntAcc keeps each lot on the account it left, while a
                            ' given SyntAcc moves all lots onto it.
                            .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = If(String.IsNullOrWhiteSpace(SyntAcc), partyItem.SyntAcc, SyntAcc)
                            .Parameters.Add("@Analytic1", SqlDbType.NVarChar, 12).Value = mBaseDocument.AnalyticGroup1
                            .Parameters.Add("@Analytic2", SqlDbType.NVarChar, 12).Value = mBaseDocument.AnalyticGroup2
                            ' ExpSumma is the cost Expense moved out of the lot: the lot's whole
                            ' Summa when fully drained, or a rounded share otherwise. For example,
                            ' 4 of 10 units worth 125.00 carries 50.00.
                            .Parameters.Add("@CostSumm", SqlDbType.Money).Value = partyItem.ExpSumma
                            .Parameters.Add("@CostVATSumm", SqlDbType.Money).Value = partyItem.ExpVATSumm
                            .Parameters.Add("@CurCostSumm", SqlDbType.Money).Value = partyItem.ExpSumma
                            ' Each lot's row gets its own Trans, so a move drawing on three lots
                            ' writes three consecutive numbers on this side.
                            .Parameters.Add("@Trans", SqlDbType.SmallInt).Value = mTransNum
                            ' RowID here is the grid row plus 15000, while the outgoing rows of
                            ' the same grid row carry the plain grid row.
                            .Parameters.Add("@RowID", SqlDbType.Int).Value = GridRow + 15000
                            .Parameters.Add("@DocNum", SqlDbType.NVarChar, 13).Value = mBaseDocument.DocNum
                            .Parameters.Add("@Comment", SqlDbType.NVarChar, 255).Value = mBaseDocument.Comment
                            .Parameters.Add("@DBCR", SqlDbType.Bit).Value = True

                            ' The row belongs to this move document, while its lot key stays that
                            ' of the source lot.
                            .Parameters.Add("@BASE", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN

                            .Parameters.Add("@UserID", SqlDbType.SmallInt).Value = BOS.ConnectionManager.UserId
                            .Parameters.Add("@Op", SqlDbType.Char, 1).Value = Opcode
                            ' These rows carry no sale amounts and no partner.
                            .Parameters.Add("@PartIdCorObject", SqlDbType.Int).Value = -1
                            .Parameters.Add("@OtherCorObject", SqlDbType.NVarChar, 12).Value = OtherCorObject

                            .ExecuteNonQuery()
                            mTransNum += CShort(1)
                            ' Cleared after each lot because the next lot adds the same names
                            ' again.
                            .Parameters.Clear()
                        End If
                    Next

                End With

            End Using
        End Sub

        ''' <summary>
        ''' Spreads an overhead cost and its VAT over stock still on hand by writing zero-quantity
        ''' MTHI rows that change only cost. Returns False and writes nothing when no stock of the
        ''' material is on hand at the document date. Throws when the amounts fail the check below.
        ''' </summary>
        Protected Friend Function OverheadExpense(BaseDocISN As Guid, MTID As Integer, Storage As String, SyntAcc As String, Qty As Decimal,
                                                  CostSumm As Decimal, VATSumm As Decimal, GridRow As Integer, PartnerID As Integer,
                                                  RowID As Integer, OpCode As String) As Boolean

            ' Holds one entry per storage and account where the chosen lot still has stock. The
            ' overhead cost is split across these entries by quantity.
            Dim PartiesList As New List(Of PartyRowShort)
            Dim PartiesListRow As PartyRowShort

            ' The total quantity on hand over all entries. It divides every share below, while Qty
            ' is the number of units the overhead was charged for; the two differ when some units
            ' have already left.
            Dim SumQty As Decimal = 0

            Dim material As MaterialsCacheRow = BOS.Cache.Materials().GetMaterialByID(MTID, True)
            Dim ExpMethod As String = material.ExpenseMethod

            ' The lot key and row start at these values and keep them unless the lookups below
            ' assign a lot.
            Dim PartyGridRow As New Guid, RowGridRow As Integer = -1
            Dim res As Integer

            Dim storageIndex As Integer
            Dim AccIndex As Integer
            Dim CostSumma As Decimal
            Dim VATSumma As Decimal
            ' CostSumAllRows and VatSumAllRows add up the first-row shares of every group before
            ' the last. CostSumCurRows and VatSumCurRows do the same for the reversal shares. Each
            ' final group then takes whatever its total leaves over.
            Dim CostSumAllRows As Decimal = 0
            Dim VatSumAllRows As Decimal = 0
            Dim CostSumAllRowsCur As Decimal = 0
            Dim VatSumAllRowsCur As Decimal = 0
            Dim CostSummaCur As Decimal
            Dim VATSummaCur As Decimal
            Dim CostSumCurRows As Decimal = 0
            Dim VatSumCurRows As Decimal = 0
            ' For methods other than "5" the cost goes to the base document's lot, split by
            ' storage and account. For method "5" it goes to the shared lot at the given storage
            ' and account.
            If ExpMethod <> "5" Then


                ' The base document's lot key is used only when that document owns lots, and the
                ' grid row then picks the lot row.
                If (Not modDocs.ExistISNInPartyTable(BOS, BaseDocISN, True)) Then
                    ' The base document owns no lots, so PartyGridRow keeps its initial value and
                    ' the row stays -1, both for the quantity query and for any rows written
                    ' below.
                    RowGridRow = -1
                Else
                    ' The lot is the one keyed by the base document's ISN at the given grid row.
                    PartyGridRow = BaseDocISN
                    RowGridRow = GridRow
                End If

                Using SqlComm As New SqlCommand
                    With SqlComm
                        .Connection = BOS.Connection

                        ' Net quantity still on hand per storage and account for that lot up to
                        ' the document date. Groups that net to zero are skipped.
                        .CommandText = " SELECT fSTORAGE, fACC , ISNULL(SUM(fQTY * (CASE fDBCR WHEN 0 then -1 ELSE 1 END)),0) AS fQTY " &
                                       " FROM MTHI " &
                                       " WHERE fPARTYBASE = @PartyBase AND fPARTYROW = @GridRow AND fDATE <= @Date " &
                                       " GROUP BY fSTORAGE, fACC"

                        With .Parameters
                            .Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = PartyGridRow
                            .Add("@GridRow", SqlDbType.Int).Value = RowGridRow
                            .Add("@Date", SqlDbType.SmallDateTime).Value = mBaseDocument.DocDate
                        End With

                        ' The ordinals are looked up once before the loop, since column positions
                        ' do not change from row to row.
                        Using SqlReader As SqlDataReader = .ExecuteReader()
                            With SqlReader
                                res = .GetOrdinal("fQTY")
                                storageIndex = .GetOrdinal("fSTORAGE")
                                AccIndex = .GetOrdinal("fACC")

                                While .Read()
                                    ' Only groups netting exactly zero are dropped. A group with a
                                    ' negative net stays in the list and lowers SumQty.
                                    If .GetDecimal(res) <> 0 Then

                                        PartiesListRow = New PartyRowShort
                                        PartiesListRow.Qty = .GetDecimal(res)
                                        PartiesListRow.Storage = .GetString(storageIndex)
                                        PartiesListRow.SyntAcc = .GetString(AccIndex)
                                        PartiesList.Add(PartiesListRow)

                                        SumQty += PartiesListRow.Qty
                                    End If
                                End While
                            End With
                        End Using

                    End With
                End Using

                ' Rounding to two places comes before the split and before the amount check, so
                ' the check sees exactly the values that are written.
                CostSumm = CostSumm.RoundAs(2)
                VATSumm = VATSumm.RoundAs(2)
                ' This is the part of the overhead that belongs to units no longer on hand.
                ' Example: 100.00 for 10 units with 4 still on hand leaves 100.00 - 40.00 = 60.00.
                ' Qty must not be zero, because decimal division by zero throws.
                CostSumAllRowsCur = CostSumm - (CostSumm / Qty * SumQty).RoundAs(2)
                VatSumAllRowsCur = VATSumm - (VATSumm / Qty * SumQty).RoundAs(2)
                ' A zero or negative cost is accepted only as a VAT-only overhead with positive
                ' VAT, and never for op "O". This check runs before the empty-stock return, so bad
                ' amounts throw even when nothing is on hand.
                If CostSumm <= 0 Then
                    If OpCode = "O" OrElse VATSumm <= 0 Then
                        Throw New ASException(Core.Resources.ValidateAmountGTZero)
                    End If
                End If

                ' Reached only after the amounts passed their check. With no groups, nothing is
                ' written, Trans stays unchanged and the caller gets False.
                If PartiesList.Count <= 0 Then
                    Return False
                End If

                ' One command writes every row of this branch. The parameters are rebuilt on each
                ' pass after the Clear at its end.
                Using com = New SqlCommand()
                    With com
                        .Connection = BOS.Connection
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "asp_addMTHIRow"

                        For rowIndex As Integer = 0 To PartiesList.Count - 1
                            PartiesListRow = PartiesList(rowIndex)
                            ' Every row of this branch goes to the lot chosen above, at the
                            ' group's own storage and account.
                            .Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = PartyGridRow
                            .Parameters.Add("@PartyRow", SqlDbType.Int).Value = RowGridRow
                            .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = mBaseDocument.DocDate
                            .Parameters.Add("@OrderNum", SqlDbType.Int).Value = mBaseDocument.DocOrderNum
                            .Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
                            .Parameters.Add("@Storage", SqlDbType.NChar, 3).Value = PartiesListRow.Storage
                            .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = PartiesListRow.SyntAcc
                            .Parameters.Add("@Analytic1", SqlDbType.NVarChar, 12).Value = mBaseDocument.AnalyticGroup1
                            .Parameters.Add("@Analytic2", SqlDbType.NVarChar, 12).Value = mBaseDocument.AnalyticGroup2
                            ' A zero quantity changes the cost of the stock in the lot without
                            ' changing how many units it holds.
                            .Parameters.Add("@Qty", SqlDbType.Money).Value = 0

                            ' The last group gets the total minus what earlier groups received, so
                            ' the split sums exactly to CostSumm. Example: 100.00 over three
                            ' groups of 1 unit gives 33.33, 33.33 and 33.34. With a single group,
                            ' its share already equals the whole amount.
                            If PartiesList.Count > 1 AndAlso rowIndex = PartiesList.Count - 1 Then
                                CostSumma = CostSumm - CostSumAllRows
                                VATSumma = VATSumm - VatSumAllRows
                            Else
                                ' Shares divide by SumQty, the units on hand, so before any
                                ' reversal the groups together book the whole CostSumm. For
                                ' example, 80.00 over groups of 2 and 6 gives 20.00, and the last
                                ' group gets 80.00 - 20.00 = 60.00.
                                CostSumma = (CostSumm / SumQty * PartiesListRow.Qty).RoundAs(2)
                                VATSumma = (VATSumm / SumQty * PartiesListRow.Qty).RoundAs(2)
                                CostSumAllRows = CostSumAllRows + CostSumma
                                VatSumAllRows = VatSumAllRows + VATSumma
                            End If
                            .Parameters.Add("@CostSumm", SqlDbType.Money).Value = CostSumma
                            .Parameters.Add("@CostVATSumm", SqlDbType.Money).Value = VATSumma
                            .Parameters.Add("@Summ", SqlDbType.Money).Value = 0
                            .Parameters.Add("@VATSumm", SqlDbType.Money).Value = 0
                            .Parameters.Add("@Cur", SqlDbType.NChar, 3).Value = BOS.NCC()
                            ' The currency cost repeats the share in document currency, because
                            ' the row's currency is the value BOS.NCC() returns.
                            .Parameters.Add("@CurCostSumm", SqlDbType.Money).Value = CostSumma
                            .Parameters.Add("@CurSumm", SqlDbType.Money).Value = 0
                            .Parameters.Add("@DBCR", SqlDbType.Bit).Value = True

                            ' fBASE is this overhead document, so DeleteTrans of this document
                            ' finds these rows even though they sit in another document's lot.
                            .Parameters.Add("@BASE", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                            .Parameters.Add("@Trans", SqlDbType.SmallInt).Value = mTransNum
                            ' RowID comes from the RowID argument. GridRow served only to pick the
                            ' lot row above.
                            .Parameters.Add("@RowID", SqlDbType.Int).Value = RowID
                            .Parameters.Add("@DocNum", SqlDbType.NVarChar, 13).Value = mBaseDocument.DocNum
                            .Parameters.Add("@Comment", SqlDbType.NVarChar, 255).Value = mBaseDocument.Comment
                            .Parameters.Add("@UserID", SqlDbType.SmallInt).Value = BOS.ConnectionManager.UserId

                            .Parameters.Add("@Op", SqlDbType.Char, 1).Value = OpCode
                            ' The partner goes onto each row; OtherCorObject is always written
                            ' empty on overhead rows.
                            .Parameters.Add("@PartIdCorObject", SqlDbType.Int).Value = PartnerID
                            .Parameters.Add("@OtherCorObject", SqlDbType.NVarChar, 12).Value = ""

                            .ExecuteNonQuery()
                            ' Each group writes its first row and then, when needed, its reversal
                            ' before the next group starts, so a group's Trans numbers are
                            ' consecutive.
                            mTransNum += CShort(1)

                            ' The first row books each group's full share of the overhead, and
                            ' this second row takes back that group's share of the part belonging
                            ' to units already gone. Example: groups of 3 and 1 units, 100.00 for
                            ' Qty 10. The first rows are 75.00 and 25.00, the reversals 45.00 and
                            ' 15.00, and the nets 30.00 and 10.00, so stock on hand carries 40.00.
                            If CostSumAllRowsCur > 0 OrElse VatSumAllRowsCur > 0 Then

                                If PartiesList.Count > 1 AndAlso rowIndex = PartiesList.Count - 1 Then
                                    CostSummaCur = CostSumAllRowsCur - CostSumCurRows
                                    VATSummaCur = VatSumAllRowsCur - VatSumCurRows
                                Else
                                    ' Reversal shares also divide by SumQty. For example, with
                                    ' 60.00 belonging to units no longer on hand and groups of 2
                                    ' and 6, the first share is 60.00 / 8 * 2 = 15.00 and the last
                                    ' gets 60.00 - 15.00 = 45.00.
                                    CostSummaCur = (CostSumAllRowsCur / SumQty * PartiesListRow.Qty).RoundAs(2)
                                    VATSummaCur = (VatSumAllRowsCur / SumQty * PartiesListRow.Qty).RoundAs(2)
                                    CostSumCurRows = CostSumCurRows + CostSummaCur
                                    VatSumCurRows = VatSumCurRows + VATSummaCur
                                End If

                                ' Only amounts and Trans change between the two rows; all other
                                ' parameters are reused.
                                .Parameters.Item("@CostSumm").Value = -1 * CostSummaCur
                                .Parameters.Item("@CostVATSumm").Value = -1 * VATSummaCur
                                .Parameters.Item("@CurCostSumm").Value = -1 * CostSummaCur
                                ' The reversal needs its own Trans. The first row has already
                                ' advanced the counter, so the parameter is refreshed here before
                                ' the second write.
                                .Parameters.Item("@Trans").Value = mTransNum

                                .ExecuteNonQuery()
                                mTransNum += CShort(1)
                            End If
                            ' Cleared on every pass because the next pass adds the same parameter
                            ' names again.
                            .Parameters.Clear()
                        Next
                    End With
                End Using
            Else

                ' For method "5", no expense for this storage and account may already rest on the
                ' average cost this overhead would change.
                Dim documentISN As Guid
                ' documentISN receives the blocking document for the message. As elsewhere, a
                ' saved document is checked excluding itself and a new one from the next date on,
                ' both for the given storage and account.
                If mBaseDocument.StoredInDb Then
                    If modDocs.ExistExpensesForStorageAndAccForDraft(BOS, mBaseDocument.ISN, mBaseDocument.DocDate, MTID, Storage, SyntAcc, documentISN) Then
                        Throw New ASException(String.Format(Resources.Resources.ExistOutputForMTAndAcc, material.MTCode, SyntAcc, Storage, BOS.CS().GetDocumentDescription(documentISN, DocumentDescriptionMode.TypeDateNum)))
                    End If
                Else
                    If modDocs.ExistExpensesForStorageAndAccFromNextDate(BOS, mBaseDocument.DocDate, MTID, Storage, SyntAcc, documentISN) Then
                        Throw New ASException(String.Format(Resources.Resources.ExistOutputForMTAndAcc, material.MTCode, SyntAcc, Storage, BOS.CS().GetDocumentDescription(documentISN, DocumentDescriptionMode.TypeDateNum)))
                    End If
                End If
                ' Looks up the material's shared lot. When none exists, PartyGridRow and
                ' RowGridRow keep their declared values and the quantity query below runs with
                ' them.
                Using SqlComm As New SqlCommand()
                    With SqlComm
                        .Connection = BOS.Connection
                        ' The shared lot of the material is the one with row -2.
                        .CommandText = " SELECT fPARTYBASE FROM PARTIES " &
                                       " WHERE fMTID = @MTID AND fPARTYROW = -2 "
                        .Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
                        Using SQLReader As SqlDataReader = SqlComm.ExecuteReader()
                            With SQLReader
                                If .Read() Then
                                    PartyGridRow = .GetGuid(.GetOrdinal("fPARTYBASE"))
                                    RowGridRow = -2
                                End If
                            End With
                        End Using
                    End With

                End Using


                Using SqlComm As New SqlCommand()
                    With SqlComm
                        .Connection = BOS.Connection
                        ' Quantity on hand in the shared lot at this storage and account up to the
                        ' document date.
                        .CommandText = " SELECT   ISNULL(SUM(fQTY * (CASE fDBCR WHEN 0 then -1 ELSE 1 END)),0) AS fQTY " &
                                       " FROM MTHI " &
                                       " WHERE fPARTYBASE = @PartyBase AND fPARTYROW = @PartyRow AND " &
                                       "       fSTORAGE = @Storage AND fACC = @SintAcc AND fDATE <= @Date "

                        With .Parameters
                            .Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = PartyGridRow
                            .Add("@PartyRow", SqlDbType.Int).Value = RowGridRow
                            .Add("@Storage", SqlDbType.NChar, 3).Value = Storage
                            .Add("@SintAcc", SqlDbType.NVarChar, 12).Value = SyntAcc
                            .Add("@Date", SqlDbType.SmallDateTime).Value = mBaseDocument.DocDate
                        End With

                        Using SqlReader As SqlDataReader = .ExecuteReader()
                            With SqlReader
                                If .Read() Then
                                    SumQty = .GetDecimal(.GetOrdinal("fQTY"))
                                End If
                            End With
                        End Using
                    End With
                End Using

                CostSumm = CostSumm.RoundAs(2)
                VATSumm = VATSumm.RoundAs(2)

                ' The amount rules match the other branch, and here too they run before the stock
                ' check, so bad amounts throw even with nothing on hand.
                If CostSumm <= 0 Then
                    If OpCode = "O" OrElse VATSumm <= 0 Then
                        Throw New ASException(Core.Resources.ValidateAmountGTZero)
                    End If
                End If

                ' Zero or negative stock at this storage and account gives the overhead nothing to
                ' attach to. Nothing is written, Trans stays and the caller gets False.
                If SumQty <= 0 Then
                    Return False
                End If

                Using com = New SqlCommand()
                    With com
                        .Connection = BOS.Connection
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "asp_addMTHIRow"

                        ' A single row books the whole CostSumm and VATSumm to the shared lot at
                        ' the given storage and account. No per-group split is needed, because the
                        ' shared lot is addressed directly.
                        .Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = PartyGridRow
                        .Parameters.Add("@PartyRow", SqlDbType.Int).Value = RowGridRow
                        .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = mBaseDocument.DocDate
                        .Parameters.Add("@OrderNum", SqlDbType.Int).Value = mBaseDocument.DocOrderNum
                        .Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
                        .Parameters.Add("@Storage", SqlDbType.NChar, 3).Value = Storage
                        .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntAcc
                        .Parameters.Add("@Analytic1", SqlDbType.NVarChar, 12).Value = mBaseDocument.AnalyticGroup1
                        .Parameters.Add("@Analytic2", SqlDbType.NVarChar, 12).Value = mBaseDocument.AnalyticGroup2
                        .Parameters.Add("@Qty", SqlDbType.Money).Value = 0
                        .Parameters.Add("@CostSumm", SqlDbType.Money).Value = CostSumm
                        .Parameters.Add("@CostVATSumm", SqlDbType.Money).Value = VATSumm
                        .Parameters.Add("@Summ", SqlDbType.Money).Value = 0
                        .Parameters.Add("@VATSumm", SqlDbType.Money).Value = 0
                        .Parameters.Add("@Cur", SqlDbType.NChar, 3).Value = BOS.NCC()
                        .Parameters.Add("@CurCostSumm", SqlDbType.Money).Value = CostSumm
                        .Parameters.Add("@CurSumm", SqlDbType.Money).Value = 0
                        .Parameters.Add("@DBCR", SqlDbType.Bit).Value = True
                        .Parameters.Add("@BASE", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                        .Parameters.Add("@Trans", SqlDbType.SmallInt).Value = mTransNum
                        .Parameters.Add("@RowID", SqlDbType.Int).Value = RowID
                        .Parameters.Add("@DocNum", SqlDbType.NVarChar, 13).Value = mBaseDocument.DocNum
                        .Parameters.Add("@Comment", SqlDbType.NVarChar, 255).Value = mBaseDocument.Comment
                        .Parameters.Add("@UserID", SqlDbType.SmallInt).Value = BOS.ConnectionManager.UserId

                        .Parameters.Add("@Op", SqlDbType.Char, 1).Value = OpCode
                        .Parameters.Add("@PartIdCorObject", SqlDbType.Int).Value = PartnerID
                        .Parameters.Add("@OtherCorObject", SqlDbType.NVarChar, 12).Value = ""

                        .ExecuteNonQuery()
                        mTransNum += CShort(1)

                        ' When fewer units are on hand than the overhead covers, a second row
                        ' takes back the share of the missing units. Example: 100.00 for 10 units
                        ' with 4 on hand books 100.00 and then 40.00 - 100.00 = -60.00.
                        If SumQty < Qty Then
                            ' The kept share is rounded before the full amount is subtracted. For
                            ' example, 100.00 for 3 units with 1 on hand gives 33.33 - 100.00 =
                            ' -66.67, leaving 33.33 net on the lot.
                            .Parameters.Item("@CostSumm").Value = ((CostSumm / Qty * SumQty).RoundAs(2) - CostSumm)
                            .Parameters.Item("@CostVATSumm").Value = ((VATSumm / Qty * SumQty).RoundAs(2) - VATSumm)
                            .Parameters.Item("@CurCostSumm").Value = ((CostSumm / Qty * SumQty).RoundAs(2) - CostSumm)
                            .Parameters.Item("@Trans").Value = mTransNum

                            .ExecuteNonQuery()
                            mTransNum += CShort(1)
                        End If

                    End With

                End Using

            End If

            ' Both branches reach this point only after writing at least one row, so True always
            ' means MTHI was changed.
            Return True
        End Function

        ''' <summary>
        ''' Adds a VAT-only correction row with op "F" to a lot; quantity and cost are zero and only
        ''' CostVATSumm carries the amount. The lot must exist, and no later expense or later VAT
        ''' correction may depend on it.
        ''' </summary>
        Protected Friend Sub VATCorrection(PartyBase As Guid, PartyRow As Integer, MTID As Integer, ExpMethod As String, Storage As String, SyntAcc As String,
                                           VATSumm As Decimal, PartnerID As Integer, RowID As Integer)
            ' The material is used only for its code in messages. The method comes from the
            ' ExpMethod parameter, not from the material.
            Dim material = BOS.Cache.Materials().GetMaterialByID(MTID, True)
            Dim QTY As Decimal = 0
            Dim CostSumm As Decimal = 0
            Dim QTYForCostSumm As Decimal
            Dim HasVATCorrOrOtherOp As Boolean = False
            ' A False result stops the correction before any other check or write. The message
            ' shows the lot key and the row joined by a space.
            If Not BOS.CS.GetMTCostFromParties(PartyBase, PartyRow, CostSumm, QTYForCostSumm, HasVATCorrOrOtherOp) Then
                Throw New ASException(String.Format(Resources.Resources.PartyNotExist, (PartyBase.ToString & " " & PartyRow.ToString)))
            End If

            ' Receives the blocking expense document from whichever check finds it, for the
            ' message.
            Dim expDocISN As Guid
            ' Method "5" is checked per storage and account, other methods per lot.
            If ExpMethod = "5" Then

                If mBaseDocument.StoredInDb Then
                    If (modDocs.ExistExpensesForStorageAndAccForDraft(BOS, mBaseDocument.ISN, mBaseDocument.DocDate, MTID, Storage, SyntAcc, expDocISN)) Then
                        Throw New ASException(String.Format(Resources.Resources.ExistOutputForMTAndAcc, material.MTCode, SyntAcc, Storage, BOS.CS().GetDocumentDescription(expDocISN, DocumentDescriptionMode.TypeDateNum)))
                    End If
                Else
                    If (modDocs.ExistExpensesForStorageAndAccFromNextDate(BOS, mBaseDocument.DocDate, MTID, Storage, SyntAcc, expDocISN)) Then
                        Throw New ASException(String.Format(Resources.Resources.ExistOutputForMTAndAcc, material.MTCode, SyntAcc, Storage, BOS.CS().GetDocumentDescription(expDocISN, DocumentDescriptionMode.TypeDateNum)))
                    End If
                End If
                Dim CorrDate As Date
                ' A VAT correction of this material at the same storage and account on a later
                ' date also blocks. CorrDate receives that date, formatted into the message.
                If (modDocs.ExistsVATCorrForStorageAndAccAtLaterDate(BOS, mBaseDocument.ISN, mBaseDocument.DocDate, MTID, Storage, SyntAcc, CorrDate)) Then
                    Throw New ASException(String.Format(Resources.Resources.VATCorrectionExistsOnDateForMTAndAcc, material.MTCode, SyntAcc, Storage, CorrDate.FormatDDMMYY()))
                End If
            Else

                If mBaseDocument.StoredInDb Then
                    ' For a saved document the later-expense check also receives the document's
                    ' order number; for a new one it receives only the date.
                    If (modDocs.ExistsExpensesWithPartyAtLaterDateForDraft(BOS, mBaseDocument.DocDate, mBaseDocument.DocOrderNum, PartyBase, PartyRow, expDocISN)) Then
                        ' The message describes the lot through the document GetPartyDocument
                        ' returns for its key and row, together with the blocking expense.
                        Dim doc As Guid = GetPartyDocument(BOS, PartyBase, PartyRow)
                        Throw New ASException(String.Format(Resources.Resources.ExistsOpAtLaterDateWithParty, BOS.CS.GetDocumentDescription(doc, DocumentDescriptionMode.TypeDateNum), BOS.CS().GetDocumentDescription(expDocISN, DocumentDescriptionMode.TypeDateNum)))
                    End If
                Else
                    If (modDocs.ExistsExpensesWithPartyAtLaterDate(BOS, mBaseDocument.DocDate, PartyBase, PartyRow, expDocISN)) Then
                        Dim doc As Guid = GetPartyDocument(BOS, PartyBase, PartyRow)
                        Throw New ASException(String.Format(Resources.Resources.ExistsOpAtLaterDateWithParty, BOS.CS.GetDocumentDescription(doc, DocumentDescriptionMode.TypeDateNum), BOS.CS().GetDocumentDescription(expDocISN, DocumentDescriptionMode.TypeDateNum)))
                    End If
                End If
                Dim CorrDate As Date
                If (modDocs.ExistsVATCorrWithPartyAtLaterDate(BOS, mBaseDocument.ISN, mBaseDocument.DocDate, PartyBase, PartyRow, CorrDate)) Then
                    Dim doc As Guid = GetPartyDocument(BOS, PartyBase, PartyRow)
                    Throw New ASException(String.Format(Resources.Resources.VATCorrectionExistsOnDateForParty, BOS.CS.GetDocumentDescription(doc, DocumentDescriptionMode.TypeDateNum), CorrDate.FormatDDMMYY()))
                End If

            End If

            ' The correction row is written only after every check has passed, so a failed check
            ' leaves no row behind and Trans unchanged.
            Using SqlComm As New SqlCommand
                With SqlComm
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_addMTHIRow"

                    With .Parameters
                        .Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = PartyBase
                        .Add("@PartyRow", SqlDbType.Int).Value = PartyRow
                        .Add("@Date", SqlDbType.SmallDateTime).Value = mBaseDocument.DocDate
                        .Add("@OrderNum", SqlDbType.Int).Value = mBaseDocument.DocOrderNum
                        .Add("@MTID", SqlDbType.Int).Value = MTID
                        .Add("@Storage", SqlDbType.NChar, 3).Value = Storage
                        .Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntAcc
                        .Add("@Analytic1", SqlDbType.NVarChar, 12).Value = mBaseDocument.AnalyticGroup1
                        .Add("@Analytic2", SqlDbType.NVarChar, 12).Value = mBaseDocument.AnalyticGroup2
                        .Add("@Qty", SqlDbType.Money).Value = 0D
                        .Add("@CostSumm", SqlDbType.Money).Value = 0D
                        .Add("@CostVATSumm", SqlDbType.Money).Value = VATSumm
                        .Add("@Summ", SqlDbType.Money).Value = 0D
                        .Add("@VATSumm", SqlDbType.Money).Value = 0D
                        .Add("@Cur", SqlDbType.NChar, 3).Value = BOS.NCC()
                        .Add("@CurCostSumm", SqlDbType.Money).Value = 0D
                        .Add("@CurSumm", SqlDbType.Money).Value = 0D
                        ' VATSumm is written with whatever sign it arrives with; nothing here
                        ' checks or rounds it.
                        .Add("@DBCR", SqlDbType.Bit).Value = True
                        .Add("@BASE", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                        .Add("@Trans", SqlDbType.SmallInt).Value = mTransNum
                        .Add("@RowID", SqlDbType.Int).Value = RowID
                        .Add("@DocNum", SqlDbType.NVarChar, 13).Value = mBaseDocument.DocNum
                        .Add("@Comment", SqlDbType.NVarChar, 255).Value = mBaseDocument.Comment
                        .Add("@UserID", SqlDbType.SmallInt).Value = BOS.ConnectionManager.UserId
                        .Add("@Op", SqlDbType.Char, 1).Value = "F"
                        .Add("@PartIdCorObject", SqlDbType.Int).Value = PartnerID
                        .Add("@OtherCorObject", SqlDbType.NVarChar, 12).Value = ""

                    End With
                    .ExecuteNonQuery()
                    mTransNum += CShort(1)

                    .Parameters.Clear()
                End With
            End Using

        End Sub

        ''' <summary>
        ''' Books an outgoing movement of QTY units from Storage. The lots come either from the
        ''' selection made here (AutoSelectedParty) or from MTExpSelectedPartiesList. Fills
        ''' PartiesListForStore with the lots actually used and writes one MTHI row per lot. Adds
        ''' SALES rows for invoices and closes lots that this expense empties. RowExpSum returns the
        ''' total cost taken out.
        ''' </summary>
        Protected Friend Sub Expense(Storage As String, MTID As Integer, MTCode As String, ExpMethod As String, QTY As Decimal, SaleSumm As Decimal,
                                     SaleVATSumm As Decimal, Curr As String, SaleCurrSumm As Decimal, GridRow As Integer, PartnerID As Integer, ExpenseSyntAcc As String,
                                     OpCode As String, AutoSelectedParty As Boolean, ByRef PartiesListForStore As List(Of PartyRow), ByRef RowExpSum As Decimal)

            Dim SumQty As Decimal = 0
            ' QtyTmp keeps the requested quantity. QTY is decremented as lots are consumed, but
            ' the sale-amount shares below must still divide by the original figure.
            Dim QtyTmp As Decimal = QTY
            ' These hold each lot's rounded sale shares before the remainder is applied. The
            ' totals below collect them, so the closing lot can add the gap between the document
            ' amounts and the shares already given.
            Dim SaleSummTmp As Decimal
            Dim SaleCurrSummTmp As Decimal
            Dim saleVATSummTMP As Decimal
            Dim SummSaleTotal As Decimal = 0
            Dim summCurrTotal As Decimal = 0
            Dim VATSummTotal As Decimal = 0
            ' Receive the blocking documents found by the checks that run before each outgoing row
            ' is written, for the messages only.
            Dim LastExpDoc As Guid
            ' On the manual path this is set for each chosen lot when the whole balance on its
            ' account is taken; only then does the lot become a candidate for closing.
            Dim Found As Boolean = False

            ' An empty method falls back to the one stored for the material, so the lot ordering
            ' and checks below always have a method.
            If String.IsNullOrWhiteSpace(ExpMethod) Then
                ExpMethod = BOS.CS().GetMaterialExpMethodByID(MTID)
            End If
            ' RowExpSum is ByRef and reset here, so it only ever holds the cost taken by this
            ' call's lots.
            RowExpSum = 0

            Dim PartiesListRow As New PartyRow
            ' Filled by the first query with the later movements of every lot of the material at
            ' this storage. Both paths filter it per lot and account for the forward replay.
            Dim PartiesList As New List(Of PartyRowShort)
            Dim PartiesListRowTmp As New PartyRowShort

            Dim PartiesListTmp As List(Of PartyRowShort)

            Dim PartyDateIndex As Integer
            Dim PartyBaseIndex As Integer
            Dim PartyRowIndex As Integer
            Dim PartyQtyIndex As Integer
            Dim PartySummIndex As Integer
            Dim PartyVATSummIndex As Integer
            Dim OrderNumIndex As Integer
            Dim DocNumIndex As Integer
            Dim DocTypeIndex As Integer
            Dim AccIndex As Integer
            Dim MTIDIndex As Integer
            ' Lots this expense empties. They are closed by asp_editPartyExpiredDate after all
            ' rows are written, and only for the listed document types.
            Dim PartiesForDelete As New List(Of PartyRow)

            ' A new list replaces whatever the caller passed in. The caller gets the lots actually
            ' used back through this ByRef argument.
            PartiesListForStore = New List(Of PartyRow)

            Using com = New SqlCommand
                With com
                    .Connection = BOS.Connection
                    ' The report-query timeout is used for this scan of the material's later
                    ' history at the storage, instead of the command default.
                    .CommandTimeout = BOS.ReportQueryTimeout

                    ' Net movement per lot, account and date strictly after the document date,
                    ' ordered by lot and then date. These later amounts are replayed below to
                    ' prove that taking stock now does not push any later balance of the same lot
                    ' and account below zero.
                    .CommandText = " SELECT fDATE, fPARTYBASE, fPARTYROW, fACC , " &
                                   "ISNULL(SUM(fQTY * (CASE fDBCR WHEN 0 then -1 ELSE 1 END)),0) AS QTY " &
                                   " FROM MTHI " &
                                   " WHERE fSTORAGE = @Storage AND fMTID = @MTID AND fDATE > @Date " &
                                   " GROUP BY fDATE, fPARTYBASE, fPARTYROW, fACC " &
                                   " ORDER BY fPARTYBASE, fPARTYROW, fDATE "
                    ' Only dates strictly after the document date are replayed. Movements of other
                    ' documents on the same date are not part of this check.
                    .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = mBaseDocument.DocDate
                    .Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
                    .Parameters.Add("@Storage", SqlDbType.NChar, 3).Value = Storage

                    Using SqlReader As SqlDataReader = .ExecuteReader()
                        With SqlReader
                            PartyBaseIndex = .GetOrdinal("fPARTYBASE")
                            PartyRowIndex = .GetOrdinal("fPARTYROW")
                            PartyDateIndex = .GetOrdinal("fDATE")
                            PartyQtyIndex = .GetOrdinal("QTY")
                            AccIndex = .GetOrdinal("fACC")

                            While .Read()
                                PartiesListRowTmp = New PartyRowShort
                                PartiesListRowTmp.DocDate = .GetDateTime(PartyDateIndex)
                                PartiesListRowTmp.PartyBase = .GetGuid(PartyBaseIndex)
                                PartiesListRowTmp.PartyRow = .GetInt32(PartyRowIndex)
                                PartiesListRowTmp.Qty = .GetDecimal(PartyQtyIndex)
                                PartiesListRowTmp.SyntAcc = .GetString(AccIndex)
                                PartiesList.Add(PartiesListRowTmp)
                            End While
                        End With
                    End Using
                End With
            End Using

            If AutoSelectedParty Then
                ' This local has the same name as the property MTExpSelectedPartiesList and hides
                ' it inside this block. The manual path below reads the field
                ' mMTExpSelectedPartiesList directly.
                Dim MTExpSelectedPartiesList As New List(Of PartyRow)

                Using com As New SqlCommand()
                    With com
                        .Connection = BOS.Connection
                        .CommandTimeout = BOS.ReportQueryTimeout

                        ' Candidate lots have a positive balance on or before the document date at
                        ' this storage, belong to this material and are not expired before that
                        ' date. Because HAVING keeps only positive quantities, Qty is never zero
                        ' when unit cost is computed from it.
                        .CommandText = " SELECT P.fDATE AS INCOMEDATE, IsNull(D.fORDERNUM, 0) AS fORDERNUM , P.fPARTYBASE, P.fPARTYROW, HI.fACC , " &
                                       "ISNULL(SUM(HI.fQTY         * (CASE HI.fDBCR WHEN 0 then -1 ELSE 1 END)),0) AS QTY , " &
                                       "ISNULL(SUM(HI.fCOSTSUMM    * (CASE HI.fDBCR WHEN 0 then -1 ELSE 1 END)),0) AS SUMM , " &
                                       "ISNULL(SUM(HI.fCOSTVATSUMM * (CASE HI.fDBCR WHEN 0 then -1 ELSE 1 END)),0) AS VATSUMM , " &
                                       "IsNull(D.fDOCTYPE, 0) AS fDOCTYPE, IsNull(D.fDOCNUM, '') AS fDOCNUM " &
                                       " FROM PARTIES AS P " &
                                       "        INNER JOIN MTHI AS HI " &
                                       "                ON (P.fPARTYBASE = HI.fPARTYBASE AND P.fPARTYROW = HI.fPARTYROW) " &
                                       "   LEFT OUTER JOIN DOCUMENTS AS D " &
                                       "                ON (D.fISN = P.fPARTYBASE) " &
                                       " WHERE HI.fSTORAGE = @Storage AND P.fMTID = @MTID AND HI.fDATE <= @Date " &
                                       " AND P.fEXPIREDDATE >= @Date " &
                                       " GROUP BY P.fDATE, P.fPARTYBASE, P.fPARTYROW, HI.fACC, D.fORDERNUM , D.fDOCTYPE, D.fDOCNUM " &
                                       " HAVING ISNULL(SUM(HI.fQTY * (CASE HI.fDBCR WHEN 0 then -1 ELSE 1 END)),0) > 0 "
                        .Parameters.Add("@Storage", SqlDbType.NChar, 3).Value = Storage
                        .Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
                        .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = mBaseDocument.DocDate

                        Using SQLReader As SqlDataReader = .ExecuteReader()
                            With SQLReader
                                PartyBaseIndex = .GetOrdinal("fPARTYBASE")
                                PartyRowIndex = .GetOrdinal("fPARTYROW")
                                PartyQtyIndex = .GetOrdinal("QTY")
                                PartySummIndex = .GetOrdinal("SUMM")
                                PartyVATSummIndex = .GetOrdinal("VATSUMM")
                                OrderNumIndex = .GetOrdinal("fORDERNUM")
                                AccIndex = .GetOrdinal("fACC")
                                PartyDateIndex = .GetOrdinal("INCOMEDATE")
                                DocNumIndex = .GetOrdinal("fDOCNUM")
                                DocTypeIndex = .GetOrdinal("fDOCTYPE")

                                While .Read()
                                    PartiesListRow = New PartyRow
                                    ' MTID and GridRow are stamped on each candidate, so
                                    ' StoreToTableExpRow and SaleMaterial later know which grid
                                    ' row a lot served.
                                    PartiesListRow.MTID = MTID
                                    PartiesListRow.GridRow = GridRow
                                    PartiesListRow.IncomeDate = .GetDateTime(PartyDateIndex)
                                    PartiesListRow.Base = .GetGuid(PartyBaseIndex)
                                    PartiesListRow.Row = .GetInt32(PartyRowIndex)
                                    PartiesListRow.Qty = .GetDecimal(PartyQtyIndex)
                                    ' Unit cost is rounded to two places; e.g. SUMM 125.00 over
                                    ' QTY 3 gives 41.67.
                                    PartiesListRow.Cost = (.GetDecimal(PartySummIndex) / PartiesListRow.Qty).RoundAs(2)
                                    ' Summa keeps the whole cost on hand. A fully drained lot
                                    ' passes it unchanged, avoiding the rounding already applied
                                    ' to Cost.
                                    PartiesListRow.Summa = .GetDecimal(PartySummIndex)
                                    ' ExpVATSumm starts as the lot's whole VAT on hand and is
                                    ' scaled down only when the lot is drained in part.
                                    PartiesListRow.ExpVATSumm = .GetDecimal(PartyVATSummIndex)
                                    ' A lot with no matching document gets order number 0 from the
                                    ' IsNull in the query, which sorts it ahead of numbered lots
                                    ' with the same income date.
                                    PartiesListRow.OrderNum = .GetInt32(OrderNumIndex)
                                    PartiesListRow.SyntAcc = .GetString(AccIndex)
                                    ' GetByte expects fDOCTYPE to come back as a one-byte value.
                                    ' Lots with no document get type 0 and an empty number from
                                    ' the IsNulls.
                                    PartiesListRow.Comment = BOS.CS().GetPartyDocDescription(CType(.GetByte(DocTypeIndex), DocumentType), .GetString(DocNumIndex))
                                    PartiesListRow.ExpQty = 0
                                    PartiesListRow.ExpSumma = 0
                                    MTExpSelectedPartiesList.Add(PartiesListRow)
                                End While

                            End With
                        End Using

                    End With
                End Using

                ' The ordering decides which lots are drained first. Methods "2" and "4" take the
                ' newest income date first, method "5" orders by account and then order number,
                ' and every other method takes the oldest first. Ties fall back to order number
                ' and then lot row.
                If MTExpSelectedPartiesList.Count > 1 Then
                    Dim MTExpSelectedPartiesListOrdered As New List(Of PartyRow)
                    If ExpMethod = "2" OrElse ExpMethod = "4" Then

                        ' For example, lots received on day 1 and day 5 are drained day 5 first
                        ' under methods "2" and "4", and day 1 first under every other method
                        ' except "5".
                        MTExpSelectedPartiesListOrdered.AddRange(MTExpSelectedPartiesList.OrderByDescending(Function(ListRow) ListRow.IncomeDate).ThenBy(Function(ListRow) ListRow.OrderNum).ThenBy(Function(ListRow) ListRow.Row))

                    ElseIf Not ExpMethod = "5" Then

                        MTExpSelectedPartiesListOrdered.AddRange(MTExpSelectedPartiesList.OrderBy(Function(ListRow) ListRow.IncomeDate).ThenBy(Function(ListRow) ListRow.OrderNum).ThenBy(Function(ListRow) ListRow.Row))

                    Else

                        ' Method "5" sorts by account text and then order number only. Lots equal
                        ' on both keep the order the query returned, since LINQ OrderBy is a
                        ' stable sort.
                        MTExpSelectedPartiesListOrdered.AddRange(MTExpSelectedPartiesList.OrderBy(Function(ListRow) ListRow.SyntAcc).ThenBy(Function(ListRow) ListRow.OrderNum))

                    End If


                    MTExpSelectedPartiesList = MTExpSelectedPartiesListOrdered


                End If

                ' SumQty adds every candidate on every account, so the coverage test below is for
                ' the storage as a whole, not per account.
                For Each PartiesListRow In MTExpSelectedPartiesList
                    SumQty += PartiesListRow.Qty
                Next

                ' The whole quantity must be coverable before any lot is touched. The message
                ' receives the shortfall as a negative number; e.g. 7 on hand for 10 requested
                ' reports -3.
                If (SumQty < QTY) Then
                    Throw New ASException(String.Format(Resources.Resources.MTEgineInavidNegativeQTY, SumQty - QTY, Storage, MTCode, mBaseDocument.DocDate.FormatDDMMYY))
                End If

                For Each PartiesListRow In MTExpSelectedPartiesList

                    ' Lots are taken in sorted order until QTY reaches zero. The remaining lots
                    ' keep ExpQty 0 and are dropped later by FindZeroQtyInList.
                    If PartiesListRow.Qty > 0 AndAlso QTY <> 0 Then
                        ' A fully drained lot passes its whole cost, and its ExpVATSumm keeps the
                        ' lot's full VAT. A partly drained lot gets a proportional share; e.g. 4
                        ' units from a lot of 10 worth 125.00 give 50.00.
                        If QTY >= PartiesListRow.Qty Then
                            ' Lots of method "5" are never queued for closing here. A lot of
                            ' another method is queued only when the value ExistAvailByParty
                            ' returns equals the quantity taken now.
                            If Not (ExpMethod = "5") Then
                                ' ExistAvailByParty is asked with the lot key, row and material
                                ' only. Storage and account are not passed to it.
                                Dim available As Decimal = BOS.CS.ExistAvailByParty(PartiesListRow.Base, PartiesListRow.Row, MTID)
                                If available - PartiesListRow.Qty = 0 Then
                                    PartiesListRow.ExpiredDate = mBaseDocument.DocDate
                                    PartiesForDelete.Add(PartiesListRow)
                                End If
                            End If
                            ' For example, 12 units asked from lots of 10 and 5, in that order:
                            ' the first lot gives all 10 and its whole cost, QTY drops to 2, and
                            ' the second gives 2 at a rounded share.
                            PartiesListRow.ExpQty = PartiesListRow.Qty
                            PartiesListRow.ExpSumma = PartiesListRow.Summa
                            QTY = QTY - PartiesListRow.Qty
                        Else
                            ' The last lot drawn is only partly used. Its cost and VAT shares are
                            ' both rounded to two places from the lot's totals on hand.
                            PartiesListRow.ExpQty = QTY
                            PartiesListRow.ExpSumma = (PartiesListRow.Summa / PartiesListRow.Qty * QTY).RoundAs(2)
                            PartiesListRow.ExpVATSumm = (PartiesListRow.ExpVATSumm / PartiesListRow.Qty * QTY).RoundAs(2)
                            QTY = 0
                        End If
                        ' FindRowInListBySyntAcc reads these three fields, so they must hold the
                        ' current lot before FindAll runs.
                        mPartyBase = PartiesListRow.Base
                        mPartyRow = PartiesListRow.Row
                        mSyntAcc = PartiesListRow.SyntAcc
                        PartiesListTmp = PartiesList.FindAll(AddressOf FindRowInListBySyntAcc)
                        ' Replays later movements of this lot and account, starting from what
                        ' stays after this expense. Example: 10 on hand and 8 taken leaves 2; a
                        ' later day netting -3 gives -1, so the expense is rejected with that
                        ' day's date.
                        Dim availableQty = PartiesListRow.ExpQty * -1 + PartiesListRow.Qty
                        For Each row In PartiesListTmp
                            availableQty += row.Qty
                            If availableQty < 0 Then
                                Throw New ASException(String.Format(Resources.Resources.MTEgineInavidNegativeQTY, availableQty, Storage, MTCode, row.DocDate.FormatDDMMYY))
                            End If
                        Next

                        ' Sale amounts are split by the quantity each lot supplies and rounded per
                        ' lot. The lot that finishes the allocation absorbs the rounding gap, so
                        ' the parts sum exactly to the document amounts. Example: 100.00 over
                        ' three lots of 1 unit gives 33.33, 33.33 and 33.34.
                        SaleSummTmp = (PartiesListRow.ExpQty * SaleSumm / QtyTmp).RoundAs(2)
                        SaleCurrSummTmp = (PartiesListRow.ExpQty * SaleCurrSumm / QtyTmp).RoundAs(2)
                        saleVATSummTMP = (PartiesListRow.ExpQty * SaleVATSumm / QtyTmp).RoundAs(2)

                        SummSaleTotal = SummSaleTotal + SaleSummTmp
                        summCurrTotal = summCurrTotal + SaleCurrSummTmp
                        VATSummTotal = VATSummTotal + saleVATSummTMP

                        ' The row that closes the allocation is either the last lot in the list
                        ' (compared by reference) or the lot that brought QTY to zero. Only that
                        ' row takes the remainder.
                        If PartiesListRow Is MTExpSelectedPartiesList(MTExpSelectedPartiesList.Count - 1) OrElse QTY = 0 Then
                            SaleSummTmp = SaleSummTmp + (SaleSumm - SummSaleTotal)
                            SaleCurrSummTmp = SaleCurrSummTmp + (SaleCurrSumm - summCurrTotal)
                            saleVATSummTMP = saleVATSummTMP + (SaleVATSumm - VATSummTotal)
                        End If

                        ' These shares travel with the lot to StoreToTableExpRow and, for
                        ' invoices, to SaleMaterial.
                        PartiesListRow.SaleSumm = SaleSummTmp
                        PartiesListRow.SaleCurrSumm = SaleCurrSummTmp
                        PartiesListRow.SaleVATSumm = saleVATSummTMP

                        ' Only lots that gave stock are added. Lots after the one that brought QTY
                        ' to zero fail the condition above and never enter the list.
                        PartiesListForStore.Add(PartiesListRow)

                    End If

                Next
            Else

                ' Manual path: the caller must have set MTExpSelectedPartiesList. Only the rows
                ' the predicate matches for this grid row are used.
                Dim PartiesListRowsForStore As List(Of PartyRow)
                Dim findRowPredicateGridRow As New MTRowFindPredicate(GridRow)
                PartiesListRowsForStore = mMTExpSelectedPartiesList.FindAll(AddressOf findRowPredicateGridRow.FindGridRowGtZeroQtyInList)

                If PartiesListRowsForStore.Count > 0 Then
                    ' The sum of the quantities chosen by hand across all selected rows of this
                    ' grid row.
                    Dim PartiesQty As Decimal = PartiesListRowsForStore.Sum(Function(row As PartyRow) row.ExpQty)
                    ' The quantities chosen across lots must add up to exactly the row quantity.
                    If PartiesQty <> QTY Then
                        Throw New ASException(String.Format(Resources.Resources.ValidateRowQTYAndPartiesQty, QTY, PartiesQty, Storage, MTCode))
                    End If
                    ' Stays Guid.Empty unless a chosen lot turns out to be recorded for another
                    ' material; it then holds that lot's key for the message after the loop.
                    Dim partyMTID As Guid

                    For Each PartiesListRow In PartiesListRowsForStore
                        ' Each chosen row is passed with the storage to RefreshPartyData before
                        ' any balance is read for it.
                        BOS.CS().RefreshPartyData(PartiesListRow, Storage)
                    Next

                    For Each tableSelectedPartyRow In PartiesListRowsForStore

                        ' Reset for each lot, so a whole-balance match on one lot cannot carry
                        ' over to the next.
                        Found = False

                        Using com = New SqlCommand
                            With com
                                .Connection = BOS.Connection
                                .CommandTimeout = BOS.ReportQueryTimeout
                                ' Balance of the chosen lot at this storage and account as of the
                                ' document date. It is grouped by material so that a lot recorded
                                ' for another material is detected.
                                .CommandText =
                                    " SELECT fMTID , ISNULL(SUM(fQTY * (CASE fDBCR WHEN 0 then -1 ELSE 1 END)),0) AS QTY , " &
                                    "ISNULL(SUM(fCOSTSUMM    * (CASE fDBCR WHEN 0 then -1 ELSE 1 END)),0) AS SUMM " &
                                    " FROM MTHI " &
                                    " WHERE fSTORAGE = @Storage " &
                                    "    AND fPARTYBASE = @PartyBase AND fPARTYROW = @PartyRow " &
                                    "   AND fDATE <= @Date AND fACC = @Acc " &
                                    " GROUP BY fMTID "

                                .Parameters.Add("@Storage", SqlDbType.NChar, 3).Value = Storage
                                .Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = tableSelectedPartyRow.Base
                                .Parameters.Add("@PartyRow", SqlDbType.Int).Value = tableSelectedPartyRow.Row
                                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = mBaseDocument.DocDate
                                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = tableSelectedPartyRow.SyntAcc

                                Using MTReader As SqlDataReader = .ExecuteReader()
                                    With MTReader
                                        ' With GROUP BY fMTID, a lot holding rows of more than one
                                        ' material returns several rows. Only the first one read
                                        ' is examined here.
                                        If .Read() Then
                                            MTIDIndex = .GetOrdinal("fMTID")
                                            PartyQtyIndex = .GetOrdinal("QTY")
                                            PartySummIndex = .GetOrdinal("SUMM")
                                            ' A new PartyRow holds the lot's balance and cost on
                                            ' this account, while the chosen row keeps the
                                            ' requested ExpQty and receives the cost share.
                                            PartiesListRow = New PartyRow

                                            PartiesListRow.Qty = .GetDecimal(PartyQtyIndex)
                                            PartiesListRow.Summa = .GetDecimal(PartySummIndex)
                                            PartiesListRow.SyntAcc = tableSelectedPartyRow.SyntAcc
                                            ' Exit For leaves the loop over the selected lots, not
                                            ' only this reader. The error is raised after the
                                            ' loop, describing the lot's document.
                                            If .GetInt32(MTIDIndex) <> MTID Then
                                                partyMTID = tableSelectedPartyRow.Base
                                                Exit For
                                            End If

                                            ' Taking more than the lot holds on this account is
                                            ' rejected, and the message gets the shortfall as a
                                            ' negative number.
                                            If (PartiesListRow.Qty < tableSelectedPartyRow.ExpQty) Then
                                                Throw New ASException(String.Format(Resources.Resources.MTEgineInavidNegativeQTYByAcc, PartiesListRow.Qty - tableSelectedPartyRow.ExpQty, Storage, MTCode, mBaseDocument.DocDate.FormatDDMMYY(), tableSelectedPartyRow.SyntAcc))
                                            End If

                                            ' Taking the whole balance passes its exact cost
                                            ' instead of a rounded share, and makes the lot a
                                            ' candidate for closing below.
                                            If PartiesListRow.Qty = tableSelectedPartyRow.ExpQty Then
                                                Found = True
                                                tableSelectedPartyRow.ExpSumma = PartiesListRow.Summa
                                            Else
                                                ' For example, a balance of 10 worth 125.00 with 4
                                                ' chosen gives 125.00 / 10 * 4 = 50.00.
                                                tableSelectedPartyRow.ExpSumma = (PartiesListRow.Summa / PartiesListRow.Qty * tableSelectedPartyRow.ExpQty).RoundAs(2)
                                            End If

                                        Else
                                            ' No MTHI rows for this lot, storage and account up to
                                            ' the document date means nothing is available, so the
                                            ' whole requested quantity is reported.
                                            Throw New ASException(String.Format(Resources.Resources.MTEgineInavidNegativeQTYByAcc, tableSelectedPartyRow.ExpQty, Storage, MTCode, mBaseDocument.DocDate.FormatDDMMYY(), tableSelectedPartyRow.SyntAcc))
                                        End If
                                    End With
                                End Using
                            End With
                        End Using

                        If Found Then
                            If Not (ExpMethod = "5") Then
                                Dim available As Decimal = BOS.CS.ExistAvailByParty(tableSelectedPartyRow.Base, tableSelectedPartyRow.Row, MTID)
                                ' The same closing rule as the automatic path, compared against
                                ' the balance just read on this account.
                                If available - PartiesListRow.Qty = 0 Then
                                    tableSelectedPartyRow.ExpiredDate = mBaseDocument.DocDate
                                    PartiesForDelete.Add(tableSelectedPartyRow)
                                End If
                            End If
                        End If


                        mPartyBase = tableSelectedPartyRow.Base
                        mPartyRow = tableSelectedPartyRow.Row
                        mSyntAcc = tableSelectedPartyRow.SyntAcc
                        PartiesListTmp = PartiesList.FindAll(AddressOf FindRowInListBySyntAcc)
                        ' This is the same forward replay as in the automatic path, starting from
                        ' the balance read above minus what this row takes.
                        Dim availableQty = tableSelectedPartyRow.ExpQty * -1 + PartiesListRow.Qty
                        For Each row In PartiesListTmp
                            availableQty += row.Qty
                            If availableQty < 0 Then
                                Throw New ASException(String.Format(Resources.Resources.MTEgineInavidNegativeQTYByAcc, availableQty, Storage, MTCode, row.DocDate.FormatDDMMYY(), row.SyntAcc))
                            End If
                        Next

                        ' Sale amounts are split by each chosen quantity over the row's original
                        ' QTY, as in the automatic path.
                        SaleSummTmp = (tableSelectedPartyRow.ExpQty * SaleSumm / QtyTmp).RoundAs(2)
                        SaleCurrSummTmp = (tableSelectedPartyRow.ExpQty * SaleCurrSumm / QtyTmp).RoundAs(2)

                        saleVATSummTMP = (tableSelectedPartyRow.ExpQty * SaleVATSumm / QtyTmp).RoundAs(2)

                        SummSaleTotal = SummSaleTotal + SaleSummTmp
                        summCurrTotal = summCurrTotal + SaleCurrSummTmp
                        VATSummTotal = VATSummTotal + saleVATSummTMP
                        ' In this path only the last selected row absorbs the rounding gap of the
                        ' sale amounts.
                        If tableSelectedPartyRow Is PartiesListRowsForStore(PartiesListRowsForStore.Count - 1) Then
                            SaleSummTmp = SaleSummTmp + (SaleSumm - SummSaleTotal)
                            SaleCurrSummTmp = SaleCurrSummTmp + (SaleCurrSumm - summCurrTotal)

                            saleVATSummTMP = saleVATSummTMP + (SaleVATSumm - VATSummTotal)
                        End If

                        tableSelectedPartyRow.SaleSumm = SaleSummTmp
                        tableSelectedPartyRow.SaleCurrSumm = SaleCurrSummTmp

                        tableSelectedPartyRow.SaleVATSumm = saleVATSummTMP
                    Next
                    ' A lot recorded for another material is reported only after the loop, using
                    ' that lot's document.
                    If Not partyMTID = Guid.Empty Then
                        Throw New ASException(String.Format(Resources.Resources.PartyMTIDinequality, BOS.CS().GetDocumentDescription(partyMTID, DocumentDescriptionMode.TypeDateNum)))
                    End If
                    ' FindAll returned a new list holding the same PartyRow objects. The ExpSumma
                    ' and Sale values set above are therefore also visible through
                    ' MTExpSelectedPartiesList.
                    PartiesListForStore = PartiesListRowsForStore
                Else
                    ' A grid row with no selected lots cannot be issued.
                    Throw New ASException(String.Format(Resources.Resources.EmptyPartiesList, Storage, MTCode, QTY))
                End If
            End If


            ' Rows with no quantity taken must produce neither MTHI nor SALES rows.
            PartiesListForStore.RemoveAll(AddressOf FindZeroQtyInList)

            ' Receives the earlier document found by the method "5" income-and-expense check, for
            ' the message only.
            Dim PartiesExpDoc As Guid
            ' Checks and writes alternate lot by lot. If a later lot fails its check, rows for the
            ' earlier lots in this loop have already been written.
            For Each partyItem In PartiesListForStore
                ' For method "5" the checks work per storage and account, since all stock of the
                ' material shares one lot. For other methods they work per lot.
                If ExpMethod = "5" Then
                    If mBaseDocument.StoredInDb Then
                        If (modDocs.ExistIncomeAndExpenseForStorageAndAcc(BOS, mBaseDocument.ISN, mBaseDocument.DocDate, MTID, Storage, partyItem.SyntAcc, LastExpDoc, PartiesExpDoc)) Then
                            Throw New ASException(String.Format(Resources.Resources.ExistInputAndOutputForMTAndAcc, MTCode, partyItem.SyntAcc, Storage, (mBaseDocument.DocDate.FormatDDMMYY), BOS.CS().GetDocumentDescription(PartiesExpDoc, DocumentDescriptionMode.TypeDateNum), BOS.CS().GetDocumentDescription(LastExpDoc, DocumentDescriptionMode.TypeDateNum)))
                        End If
                    Else
                        If (modDocs.ExistIncomeAndExpenseForStorageAndAccForNexDate(BOS, mBaseDocument.DocDate, MTID, Storage, partyItem.SyntAcc, LastExpDoc, PartiesExpDoc)) Then
                            Throw New ASException(String.Format(Resources.Resources.ExistInputAndOutputForMTAndAcc, MTCode, partyItem.SyntAcc, Storage, (mBaseDocument.DocDate.FormatDDMMYY), BOS.CS().GetDocumentDescription(PartiesExpDoc, DocumentDescriptionMode.TypeDateNum), BOS.CS().GetDocumentDescription(LastExpDoc, DocumentDescriptionMode.TypeDateNum)))
                        End If
                    End If
                    ' For method "5" this check runs for saved and new documents alike, with the
                    ' document's date and order number.
                    If modDocs.ExistOpAffectingCostOrVATForStorageAndAcc(BOS, mBaseDocument.DocDate, mBaseDocument.DocOrderNum, MTID, Storage, partyItem.SyntAcc, LastExpDoc) Then
                        Throw New ASException(String.Format(Resources.Resources.ExistOpAffectingCostOrVATForMTAndAcc, MTCode, partyItem.SyntAcc, Storage, (BOS.CS().GetDocumentDescription(LastExpDoc, DocumentDescriptionMode.TypeDateNum))))
                    End If

                Else

                    ' For other methods the check is per lot key and row. The message names the
                    ' lot's document and the blocking operation.
                    If modDocs.ExistOpAffectingCostOrVATForParty(BOS, mBaseDocument.DocDate, partyItem.Base, partyItem.Row, LastExpDoc) Then
                        Dim doc As Guid = GetPartyDocument(BOS, partyItem.Base, partyItem.Row)
                        Throw New ASException(String.Format(Resources.Resources.ExistsOpAtLaterDateWithParty, BOS.CS().GetDocumentDescription(doc, DocumentDescriptionMode.TypeDateNum), BOS.CS().GetDocumentDescription(LastExpDoc, DocumentDescriptionMode.TypeDateNum)))
                    End If

                End If
                ' The outgoing row for a lot is written only after that lot's checks pass.
                StoreToTableExpRow(Storage, MTID, Curr, PartnerID, ExpenseSyntAcc, partyItem, OpCode)
                ' RowExpSum adds each lot's ExpSumma; for example, lots giving 125.00 and 50.00
                ' return 175.00 to the caller.
                RowExpSum += partyItem.ExpSumma
            Next
            ' Only invoice document types record the sale; other expense types write stock rows
            ' only.
            If mBaseDocument.DocType.Inlist(DocumentType.MTInvoiceDoc, DocumentType.MTInvoiceRetailDoc) Then
                ' Runs after all stock rows, so the SALES rows take Trans numbers that follow the
                ' MTHI rows of the same call.
                SaleMaterial(Storage, MTID, Curr, PartiesListForStore)
            End If

            ' Lots are closed only for these document types and never for method "5". DeleteTrans
            ' resets the expiry date of lots for the same outgoing document types.
            If ExpMethod <> "5" Then
                If mBaseDocument.DocType = DocumentType.MTExpenseDoc OrElse
                   mBaseDocument.DocType = DocumentType.MTInvoiceDoc OrElse
                   mBaseDocument.DocType = DocumentType.MTInvoiceRetailDoc OrElse
                   mBaseDocument.DocType = DocumentType.MTComplectationDoc OrElse
                   mBaseDocument.DocType = DocumentType.MTDeComplectationDoc OrElse
                   mBaseDocument.DocType = DocumentType.MTRevaluationDoc OrElse
                   mBaseDocument.DocType = DocumentType.QWExploitDoc Then

                    Using SqlComm As New SqlCommand
                        With SqlComm
                            .Connection = BOS.Connection
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "asp_editPartyExpiredDate"

                            ' Lot keys change per lot, while date and document stay the same for
                            ' every row.
                            .Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier)
                            .Parameters.Add("@PartyRow", SqlDbType.Int)
                            .Parameters.Add("@ExpiredDate", SqlDbType.SmallDateTime).Value = mBaseDocument.DocDate
                            ' The key sent is the document's DocISN, not the ISN that the rows
                            ' carry as fBASE.
                            .Parameters.Add("@ExpiredDocISN", SqlDbType.UniqueIdentifier).Value = mBaseDocument.DocISN

                            ' The ExpiredDate set on each PartyRow is not sent. The document date
                            ' is used for every lot closed here.
                            For Each partyItem In PartiesForDelete
                                .Parameters("@PartyBase").Value = partyItem.Base
                                .Parameters("@PartyRow").Value = partyItem.Row
                                ' Only the lot key and row change between calls, so each queued
                                ' lot costs exactly one asp_editPartyExpiredDate call.
                                .ExecuteNonQuery()
                            Next
                        End With
                    End Using
                End If
            End If
        End Sub

        ''' <summary>
        ''' Records the sale of a service or inventory number in SALES only, with no lot, an empty
        ''' storage and zero cost. Op is "R" for MTInvoiceDoc and "T" for other types.
        ''' </summary>
        Protected Friend Sub SaleServiceOrInvNum(ItemType As String, ItemID As Integer, GridRow As Integer, QTY As Decimal,
                                                 Summ As Decimal, VATSumm As Decimal, Curr As String, CurrSumm As Decimal)

            ' The amounts are rounded to two places before writing. Unlike Income, none of them
            ' has to be positive.
            Summ = Summ.RoundAs(2)
            CurrSumm = CurrSumm.RoundAs(2)
            VATSumm = VATSumm.RoundAs(2)

            ' A zero or negative quantity is rejected, but the amounts are not checked.
            If QTY <= 0 Then
                Throw New ASException(Resources.Resources.ValidateQuantIsPositive)
            End If

            Using SqlComm As New SqlCommand
                With SqlComm
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_addSALESRow"

                    With .Parameters
                        .Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = Guid.Empty
                        .Add("@PartyRow", SqlDbType.Int).Value = -1
                        .Add("@Date", SqlDbType.SmallDateTime).Value = mBaseDocument.DocDate
                        ' Empty storage and zero cost, since the row takes no stock from any lot.
                        .Add("@Storage", SqlDbType.NChar, 3).Value = ""
                        .Add("@Analytic1", SqlDbType.NVarChar, 12).Value = mBaseDocument.AnalyticGroup1
                        .Add("@Analytic2", SqlDbType.NVarChar, 12).Value = mBaseDocument.AnalyticGroup2
                        ' ItemType and ItemID come from the caller, unlike SaleMaterial, which
                        ' always writes the materials type and the material id.
                        .Add("@ItemType", SqlDbType.Char, 1).Value = ItemType
                        .Add("@ItemID", SqlDbType.Int).Value = ItemID
                        .Add("@Qty", SqlDbType.Money).Value = QTY
                        .Add("@CostSumm", SqlDbType.Money).Value = 0
                        .Add("@CostVATSumm", SqlDbType.Money).Value = 0
                        .Add("@Summ", SqlDbType.Money).Value = Summ
                        .Add("@VATSumm", SqlDbType.Money).Value = VATSumm
                        .Add("@Cur", SqlDbType.NChar, 3).Value = Curr
                        .Add("@CurSumm", SqlDbType.Money).Value = CurrSumm
                        .Add("@DBCR", SqlDbType.Bit).Value = True

                        .Add("@BASE", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                        ' SALES rows share the engine's Trans counter with the MTHI and PARTIES
                        ' writes, so the numbering runs across all three tables.
                        .Add("@Trans", SqlDbType.SmallInt).Value = mTransNum
                        .Add("@RowID", SqlDbType.Int).Value = GridRow
                        .Add("@Op", SqlDbType.Char, 1).Value = If(mBaseDocument.DocType = DocumentType.MTInvoiceDoc, "R", "T")
                    End With

                    .ExecuteNonQuery()
                    mTransNum += CShort(1)

                End With
            End Using
        End Sub

        ''' <summary>
        ''' Writes one SALES row per lot an invoice consumed, with cost from the lot and the sale
        ''' amounts split in Expense. Per-lot parameters are declared once and only their values
        ''' change on each pass.
        ''' </summary>
        Private Sub SaleMaterial(Storage As String, MTID As Integer, Curr As String, PartiesListForStore As List(Of PartyRow))
            Using SqlComm As New SqlCommand
                With SqlComm
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_addSALESRow"

                    With .Parameters
                        ' Declared without values here; the loop assigns them for each lot before
                        ' every call.
                        .Add("@PartyBase", SqlDbType.UniqueIdentifier)
                        .Add("@PartyRow", SqlDbType.Int)
                        .Add("@Date", SqlDbType.SmallDateTime).Value = mBaseDocument.DocDate
                        .Add("@Storage", SqlDbType.NChar, 3).Value = Storage
                        .Add("@Analytic1", SqlDbType.NVarChar, 12).Value = mBaseDocument.AnalyticGroup1
                        .Add("@Analytic2", SqlDbType.NVarChar, 12).Value = mBaseDocument.AnalyticGroup2

                        ' CStr turns the enum value into its numeric text, which fills the
                        ' one-character ItemType parameter.
                        .Add("@ItemType", SqlDbType.Char, 1).Value = CStr(InvoiceRowType.Materials)
                        .Add("@ItemID", SqlDbType.Int).Value = MTID
                        .Add("@Qty", SqlDbType.Money)
                        .Add("@CostSumm", SqlDbType.Money)
                        .Add("@CostVATSumm", SqlDbType.Money)
                        .Add("@Summ", SqlDbType.Money)
                        .Add("@VATSumm", SqlDbType.Money)
                        .Add("@Cur", SqlDbType.NChar, 3).Value = Curr
                        .Add("@CurSumm", SqlDbType.Money)
                        .Add("@DBCR", SqlDbType.Bit).Value = True

                        .Add("@BASE", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                        ' This starting value is replaced on every pass before the call, so each
                        ' row gets the current counter.
                        .Add("@Trans", SqlDbType.SmallInt).Value = mTransNum
                        .Add("@RowID", SqlDbType.Int)
                        .Add("@Op", SqlDbType.Char, 1).Value = If(mBaseDocument.DocType = DocumentType.MTInvoiceDoc, "R", "T")
                    End With

                    ' An empty list writes nothing and leaves Trans unchanged.
                    For Each partyItem In PartiesListForStore
                        .Parameters("@PartyBase").Value = partyItem.Base
                        .Parameters("@PartyRow").Value = partyItem.Row
                        ' Quantity, cost and sale amounts all come from what Expense stored on the
                        ' lot, so each sale row matches the stock row written for the same lot.
                        .Parameters("@Qty").Value = partyItem.ExpQty
                        .Parameters("@CostSumm").Value = partyItem.ExpSumma
                        .Parameters("@CostVATSumm").Value = partyItem.ExpVATSumm
                        .Parameters("@Summ").Value = partyItem.SaleSumm
                        .Parameters("@VATSumm").Value = partyItem.SaleVATSumm
                        .Parameters("@CurSumm").Value = partyItem.SaleCurrSumm
                        .Parameters("@Trans").Value = mTransNum
                        ' RowID comes from each lot's GridRow. Expense stamps it on the automatic
                        ' path; on the manual path it comes with the selection.
                        .Parameters("@RowID").Value = partyItem.GridRow

                        .ExecuteNonQuery()
                        mTransNum += CShort(1)
                    Next
                End With
            End Using
        End Sub

        ''' <summary>
        ''' This works like SaleServiceOrInvNum but uses op "V" and has no quantity check.
        ''' </summary>
        Protected Friend Sub ReturnOfSaleInvNumOrService(ItemType As String, ItemID As Integer, GridRow As Integer, QTY As Decimal,
                                                         Summ As Decimal, VATSumm As Decimal, Curr As String, CurrSumm As Decimal)

            ' The amounts are rounded as in SaleServiceOrInvNum. The quantity is written as given,
            ' even when it is zero or negative.
            Summ = Summ.RoundAs(2)
            CurrSumm = CurrSumm.RoundAs(2)
            VATSumm = VATSumm.RoundAs(2)

            Using SqlComm As New SqlCommand
                With SqlComm
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_addSALESRow"

                    With .Parameters
                        .Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = Guid.Empty
                        .Add("@PartyRow", SqlDbType.Int).Value = -1
                        .Add("@Date", SqlDbType.SmallDateTime).Value = mBaseDocument.DocDate
                        .Add("@Storage", SqlDbType.NChar, 3).Value = ""
                        .Add("@Analytic1", SqlDbType.NVarChar, 12).Value = mBaseDocument.AnalyticGroup1
                        .Add("@Analytic2", SqlDbType.NVarChar, 12).Value = mBaseDocument.AnalyticGroup2
                        .Add("@ItemType", SqlDbType.Char, 1).Value = ItemType
                        .Add("@ItemID", SqlDbType.Int).Value = ItemID
                        .Add("@Qty", SqlDbType.Money).Value = QTY
                        .Add("@CostSumm", SqlDbType.Money).Value = 0
                        .Add("@CostVATSumm", SqlDbType.Money).Value = 0
                        .Add("@Summ", SqlDbType.Money).Value = Summ
                        .Add("@VATSumm", SqlDbType.Money).Value = VATSumm
                        .Add("@Cur", SqlDbType.NChar, 3).Value = Curr
                        .Add("@CurSumm", SqlDbType.Money).Value = CurrSumm
                        .Add("@DBCR", SqlDbType.Bit).Value = True

                        .Add("@BASE", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                        .Add("@Trans", SqlDbType.SmallInt).Value = mTransNum
                        .Add("@RowID", SqlDbType.Int).Value = GridRow
                        .Add("@Op", SqlDbType.Char, 1).Value = "V"
                    End With

                    .ExecuteNonQuery()
                    mTransNum += CShort(1)
                End With
            End Using
        End Sub
        ''' <summary>
        ''' Records a customer return in SALES with op "V". If the goods go back to an existing lot
        ''' (bNewParty False), that lot is first reopened with the maximum operation date. Lots of
        ''' method "5" are skipped, since Expense never closes them.
        ''' </summary>
        Protected Friend Sub ReturnOfSaleMaterial(PartyBase As Guid, PartyRow As Integer, Storage As String, MTID As Integer, ExpMethod As String, Qty As Decimal, Summ As Decimal,
                                                  VATSumm As Decimal, CostSumm As Decimal, CostVATSumm As Decimal, Curr As String, CurrSumm As Decimal, GridRow As Integer, bNewParty As Boolean)

            ' One command serves both the optional reopening and the SALES write. Its type is set
            ' once for both.
            Using SqlComm As New SqlCommand
                With SqlComm
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    If Not bNewParty Then

                        .CommandText = "asp_editPartyExpiredDate"

                        .Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier)
                        .Parameters.Add("@PartyRow", SqlDbType.Int)
                        ' Reopening sets the expiry to the maximum operation date, so the expiry
                        ' filter in Expense's lot search finds the lot again.
                        .Parameters.Add("@ExpiredDate", SqlDbType.SmallDateTime).Value = CommonConstants.maxOPDate
                        ' The expiry document key sent is this return's DocISN.
                        .Parameters.Add("@ExpiredDocISN", SqlDbType.UniqueIdentifier).Value = mBaseDocument.DocISN

                        ' For method "5" the parameters are added and then cleared without a call,
                        ' so no PARTIES row changes.
                        If Not ExpMethod = "5" Then
                            .Parameters("@PartyBase").Value = PartyBase
                            .Parameters("@PartyRow").Value = PartyRow

                            .ExecuteNonQuery()
                        End If

                        ' Cleared before the command is reused for asp_addSALESRow, whose
                        ' parameters differ.
                        .Parameters.Clear()

                    End If

                    ' The command type stays StoredProcedure from the top, so only the procedure
                    ' name and parameters change.
                    .CommandText = "asp_addSALESRow"
                    .Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = PartyBase
                    .Parameters.Add("@PartyRow", SqlDbType.Int).Value = PartyRow
                    .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = mBaseDocument.DocDate
                    .Parameters.Add("@Storage", SqlDbType.NChar, 3).Value = Storage
                    .Parameters.Add("@Analytic1", SqlDbType.NVarChar, 12).Value = mBaseDocument.AnalyticGroup1
                    .Parameters.Add("@Analytic2", SqlDbType.NVarChar, 12).Value = mBaseDocument.AnalyticGroup2
                    .Parameters.Add("@ItemType", SqlDbType.Char, 1).Value = CStr(InvoiceRowType.Materials)
                    .Parameters.Add("@ItemID", SqlDbType.Int).Value = MTID
                    ' Quantity and amounts are written as given, without the rounding that the
                    ' return of a service applies.
                    .Parameters.Add("@Qty", SqlDbType.Money).Value = Qty
                    .Parameters.Add("@CostSumm", SqlDbType.Money).Value = CostSumm
                    .Parameters.Add("@CostVATSumm", SqlDbType.Money).Value = CostVATSumm
                    .Parameters.Add("@Summ", SqlDbType.Money).Value = Summ
                    .Parameters.Add("@VATSumm", SqlDbType.Money).Value = VATSumm
                    .Parameters.Add("@Cur", SqlDbType.NChar, 3).Value = Curr
                    .Parameters.Add("@CurSumm", SqlDbType.Money).Value = CurrSumm
                    .Parameters.Add("@DBCR", SqlDbType.Bit).Value = True
                    .Parameters.Add("@BASE", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                    .Parameters.Add("@Trans", SqlDbType.SmallInt).Value = mTransNum
                    .Parameters.Add("@RowID", SqlDbType.Int).Value = GridRow
                    .Parameters.Add("@Op", SqlDbType.Char, 1).Value = "V"

                    .ExecuteNonQuery()
                    mTransNum += CShort(1)
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Checks that removing this document's stock rows leaves no later operation without stock
        ''' or with changed cost. It then deletes the rows and reopens lots the document had closed.
        ''' Returns True when asp_deleteMTHIRow reports deleted rows. Every check runs before the
        ''' first delete, so a failed check writes nothing.
        ''' </summary>
        Protected Friend Function DeleteTrans(Optional ByVal bForDraftMode As Boolean = False) As Boolean
            ' LastOpDoc and LastReturnExpDoc receive blocking documents from the checks. They
            ' appear only in messages.
            Dim LastOpDoc As Guid = Guid.Empty
            Dim LastReturnExpDoc As Guid = Guid.Empty
            ' Lots fed by an overhead's own incoming rows, collected for the per-day balance
            ' check.
            Dim PartyBaseList As New List(Of Guid)

            Dim DocDateIndex As Integer
            Dim MTCodeIndex As Integer
            Dim StorageIndex As Integer
            Dim QTYIndex As Integer
            Dim AccIndex As Integer

            ' The material code and storage of the day being read, kept for the message.
            Dim CurStorage As String = ""
            Dim CurMTCode As String = ""

            Dim PartiesListRowOriginal As New PartyRowShort

            Dim documentName As String
            Dim MTAverageList As New List(Of MTHIRow)
            Dim MTFIFOLIFOList As New List(Of MTHIRow)

            ' Set only when the lot-search branch runs. It later decides whether overheads, moves
            ' and revaluations reopen their lots.
            Dim partySearchIsNeeded As Boolean = False
            Dim rowsDeleted As Boolean

            Dim Curdoc As Document = mBaseDocument


            ' Splits the document's MTHI rows by method: "5" rows go into MTAverageList, all
            ' others into MTFIFOLIFOList.
            GetDocMTLIST(MTAverageList, MTFIFOLIFOList)

            ' Documents that create lots take this branch. Every other type falls to the per-type
            ' checks in the Else.
            If modDocs.IsMTPartyDoc(Curdoc.DocType) Then
                ' A document that creates lots and has no method "5" rows cannot be removed once
                ' any operation uses its lots.
                If MTAverageList.Count = 0 Then
                    ' Only lots keyed by this document's ISN count here. The operations check then
                    ' looks for any use of them.
                    If modDocs.ExistISNInPartyTable(BOS, Curdoc.ISN, True) Then
                        If modDocs.ExistOperationsWithParty(BOS, Curdoc.ISN, True) Then
                            ' The name combines the lot document's description with its date in
                            ' FormatDDMMYY form.
                            documentName = "(" & BOS.CS().GetPartyDocDescription(Curdoc.DocType, Curdoc.DocNum) & ", " & Core.Resources.DateShort & " " & Curdoc.DocDate.FormatDDMMYY & ")"
                            ' bForDraftMode only picks the message text; the checks themselves are
                            ' the same.
                            If bForDraftMode Then
                                Throw New ASException(String.Format(Resources.Resources.PartyExistsOperationsForDraft, documentName))
                            Else
                                Throw New ASException(String.Format(Resources.Resources.PartyExistsOperations, documentName))
                            End If
                        End If
                    Else
                        ' A customer return tied to a base document is checked like a move.
                        If Curdoc.DocType = DocumentType.MTReturnFromCustomerDoc AndAlso Not Curdoc.BaseISN = Guid.Empty Then
                            DeleteMTMoveAndMTReturnTrans()
                        Else
                            ' Marks that the lot search ran, which later lets overheads, moves and
                            ' revaluations reopen their lots.
                            partySearchIsNeeded = True
                            Using SqlComm As New SqlCommand
                                With SqlComm
                                    .Connection = BOS.Connection
                                    ' Net movement of the lot per date by other documents from the
                                    ' document date on. A negative day means stock received here
                                    ' was issued later.
                                    .CommandText = " SELECT H.fDATE, M.fMTCODE, H.fSTORAGE, H.fACC , " &
                                                   "isnull(SUM(H.fQTY * (CASE H.fDBCR WHEN 0 then -1 ELSE 1 END)), 0) AS QTY " &
                                                   " FROM MTHI AS H JOIN MATERIALS AS M ON H.fMTID = M.fMTID " &
                                                   " WHERE H.fPARTYBASE = @PartyBase AND H.fDATE >= @Date AND H.fBASE <> @DocISN " &
                                                   " GROUP BY H.fDATE, M.fMTCODE, H.fSTORAGE, H.fACC " &
                                                   " ORDER BY H.fDATE "

                                    ' Covers the document date itself and every later date, and
                                    ' leaves out this document's own rows.
                                    .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = mBaseDocument.DocDate
                                    .Parameters.Add("@DocISN", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                                    .Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier)

                                    ' Only incoming rows are checked, one query each, filtered by
                                    ' lot key alone. Every row number of the lot is therefore
                                    ' summed per day, storage and account.
                                    For Each MT In MTFIFOLIFOList
                                        If MT.DbCr Then
                                            .Parameters("@PartyBase").Value = MT.Base

                                            Using SQLReader As SqlDataReader = .ExecuteReader()
                                                With SQLReader
                                                    QTYIndex = .GetOrdinal("QTY")
                                                    While .Read()
                                                        PartiesListRowOriginal = New PartyRowShort
                                                        PartiesListRowOriginal.Qty = .GetDecimal(QTYIndex)
                                                        ' Each day's net is judged on its own, not as a
                                                        ' running balance. For example, days of +5 and -3
                                                        ' still fail on the -3 day.
                                                        If PartiesListRowOriginal.Qty < 0 Then
                                                            documentName = "(" & BOS.CS().GetPartyDocDescription(mBaseDocument.DocType, mBaseDocument.DocNum) & ", " & Core.Resources.DateShort & " " & mBaseDocument.DocDate.FormatDDMMYY & ")"
                                                            If bForDraftMode Then
                                                                Throw New ASException(String.Format(Resources.Resources.PartyExistsOperationsForDraft, documentName))
                                                            Else
                                                                Throw New ASException(String.Format(Resources.Resources.PartyExistsOperations, documentName))
                                                            End If
                                                        End If
                                                    End While
                                                End With
                                            End Using
                                        End If

                                    Next
                                End With
                            End Using

                            ' Incoming rows report this document itself, while outgoing rows
                            ' report the lot's own document.
                            For Each MTRow In MTFIFOLIFOList
                                If MTRow.DbCr Then
                                    If modDocs.ExistOpAffectingCostOrVATForParty(BOS, mBaseDocument.DocDate, MTRow.Base, MTRow.Row, LastOpDoc) Then
                                        Throw New ASException(String.Format(Resources.Resources.ExistsOpAtLaterDateWithParty, BOS.CS.GetDocumentDescription(mBaseDocument.ISN, DocumentDescriptionMode.TypeDateNum), BOS.CS().GetDocumentDescription(LastOpDoc, DocumentDescriptionMode.TypeDateNum)))
                                    End If
                                Else
                                    If modDocs.ExistOpAffectingCostOrVATForParty(BOS, mBaseDocument.DocDate, MTRow.Base, MTRow.Row, LastOpDoc) Then
                                        Dim doc As Guid = GetPartyDocument(BOS, MTRow.Base, MTRow.Row)
                                        Throw New ASException(String.Format(Resources.Resources.ExistsOpAtLaterDateWithParty, BOS.CS.GetDocumentDescription(doc, DocumentDescriptionMode.TypeDateNum), BOS.CS().GetDocumentDescription(LastOpDoc, DocumentDescriptionMode.TypeDateNum)))
                                    End If
                                End If
                            Next

                        End If
                    End If

                Else

                    ' Method "5": removing an incoming row must not strand a later expense, and
                    ' removing an outgoing row must not strand a later income-and-expense pair.
                    For Each MTRow In MTAverageList
                        If MTRow.DbCr Then
                            If modDocs.ExistExpensesForStorageAndAcc(BOS, mBaseDocument.ISN, mBaseDocument.DocDate, MTRow.MTID, MTRow.Storage, MTRow.SyntAcc, LastReturnExpDoc) Then
                                Throw New ASException(String.Format(Resources.Resources.ExistOutputForMTAndAcc, MTRow.MTCode, MTRow.SyntAcc, MTRow.Storage, BOS.CS().GetDocumentDescription(LastReturnExpDoc, DocumentDescriptionMode.TypeDateNum)))
                            End If
                        Else
                            If modDocs.ExistIncomeAndExpenseForStorageAndAcc(BOS, mBaseDocument.ISN, mBaseDocument.DocDate, MTRow.MTID, MTRow.Storage, MTRow.SyntAcc, LastReturnExpDoc, LastOpDoc) Then
                                Throw New ASException(String.Format(Resources.Resources.ExistInputAndOutputForMTAndAcc, MTRow.MTCode, MTRow.SyntAcc, MTRow.Storage, (mBaseDocument.DocDate.FormatDDMMYY), BOS.CS().GetDocumentDescription(LastOpDoc, DocumentDescriptionMode.TypeDateNum), BOS.CS().GetDocumentDescription(LastReturnExpDoc, DocumentDescriptionMode.TypeDateNum)))
                            End If
                        End If

                        If modDocs.ExistOpAffectingCostOrVATForStorageAndAcc(BOS, mBaseDocument.DocDate, mBaseDocument.DocOrderNum, MTRow.MTID, MTRow.Storage, MTRow.SyntAcc, LastReturnExpDoc) Then
                            Throw New ASException(String.Format(Resources.Resources.ExistOpAffectingCostOrVATForMTAndAcc, MTRow.MTCode, MTRow.SyntAcc, MTRow.Storage, BOS.CS().GetDocumentDescription(LastReturnExpDoc, DocumentDescriptionMode.TypeDateNum)))
                        End If

                    Next
                    Dim ExpenseQTY As Decimal = 0
                    Dim Summ As Decimal = 0

                    Using SqlComm As New SqlCommand
                        With SqlComm
                            .Connection = BOS.Connection
                            ' Net movement per day by other documents at the row's storage and
                            ' account, from the document date on. The ORDER BY lets the running
                            ' total follow the days in order.
                            .CommandText = " SELECT H.fDATE, M.fMTCODE, H.fSTORAGE, H.fACC , " &
                                            "isnull(SUM(H.fQTY * (CASE H.fDBCR WHEN 0 then -1 ELSE 1 END)), 0) AS QTY " &
                                            " FROM MTHI AS H JOIN MATERIALS AS M ON H.fMTID = M.fMTID " &
                                            " WHERE H.fMTID = @MTID AND H.fSTORAGE = @Storage AND H.fACC = @Acc " &
                                            "   AND H.fDATE >= @Date AND H.fBASE <> @DocISN " &
                                            " GROUP BY H.fDATE, M.fMTCODE, H.fSTORAGE, H.fACC " &
                                            " ORDER BY H.fDATE "
                            .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = mBaseDocument.DocDate
                            .Parameters.Add("@DocISN", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                            ' Declared once and set for each incoming row before its query.
                            .Parameters.Add("@Storage", SqlDbType.NChar, 3)
                            .Parameters.Add("@MTID", SqlDbType.Int)
                            .Parameters.Add("@Acc", SqlDbType.NVarChar, 12)

                            ' For each incoming row, the remainder from GetMTRemByStorageAndAcc
                            ' takes each later day's net movement by other documents in turn. A
                            ' negative running result stops the delete with that day's date.
                            For Each MTRow In MTAverageList
                                If MTRow.DbCr Then
                                    BOS.CS().GetMTRemByStorageAndAcc(MTRow.Storage, MTRow.MTID, MTRow.SyntAcc, mBaseDocument.DocDate, Summ, ExpenseQTY)
                                    .Parameters("@MTID").Value = MTRow.MTID
                                    .Parameters("@Storage").Value = MTRow.Storage
                                    .Parameters("@Acc").Value = MTRow.SyntAcc

                                    Using SQLReader As SqlDataReader = .ExecuteReader()
                                        With SQLReader
                                            DocDateIndex = .GetOrdinal("fDATE")
                                            QTYIndex = .GetOrdinal("QTY")
                                            MTCodeIndex = .GetOrdinal("fMTCODE")
                                            StorageIndex = .GetOrdinal("fSTORAGE")
                                            AccIndex = .GetOrdinal("fACC")

                                            While .Read()
                                                PartiesListRowOriginal = New PartyRowShort
                                                PartiesListRowOriginal.DocDate = .GetDateTime(DocDateIndex)
                                                PartiesListRowOriginal.PartyBase = MTRow.Base
                                                CurMTCode = .GetString(MTCodeIndex)
                                                CurStorage = .GetString(StorageIndex)
                                                PartiesListRowOriginal.Qty = .GetDecimal(QTYIndex)
                                                PartiesListRowOriginal.SyntAcc = .GetString(AccIndex)

                                                ExpenseQTY += PartiesListRowOriginal.Qty
                                                If ExpenseQTY < 0 Then
                                                    Throw New ASException(String.Format(Resources.Resources.MTEgineInavidNegativeQTYByAcc, ExpenseQTY, CurStorage, CurMTCode, PartiesListRowOriginal.DocDate.FormatDDMMYY, MTRow.SyntAcc))
                                                End If

                                            End While
                                        End With
                                    End Using
                                End If
                            Next
                        End With
                    End Using

                    ' Lots in the same document for other methods still block deletion once any
                    ' operation uses them.
                    If MTFIFOLIFOList.Count > 0 Then
                        If modDocs.ExistISNInPartyTable(BOS, Curdoc.ISN, True) Then
                            If modDocs.ExistOperationsWithParty(BOS, Curdoc.ISN, True) Then
                                documentName = "(" & BOS.CS.GetPartyDocDescription(mBaseDocument.DocType, mBaseDocument.DocNum) & ", " & Core.Resources.DateShort & " " & mBaseDocument.DocDate.FormatDDMMYY & ")"

                                If bForDraftMode Then
                                    Throw New ASException(String.Format(Resources.Resources.PartyExistsOperationsForDraft, documentName))
                                Else
                                    Throw New ASException(String.Format(Resources.Resources.PartyExistsOperations, documentName))
                                End If
                            End If
                        End If
                    End If

                End If
            Else
                ' Overhead and import declaration rows are checked only for documents that are not
                ' drafts.
                If (mBaseDocument.DocType = DocumentType.MTOverheadExpDoc OrElse mBaseDocument.DocType = DocumentType.MTImportDeclarationDoc) AndAlso Not mBaseDocument.IsDraft Then
                    Dim ExpenseDoc As Guid
                    ' Method "5" rows of an overhead or import declaration block deletion when an
                    ' expense exists for their storage and account.
                    If MTAverageList.Count > 0 Then
                        For Each MTRow In MTAverageList
                            If modDocs.ExistExpensesForStorageAndAcc(BOS, mBaseDocument.ISN, mBaseDocument.DocDate, MTRow.MTID, MTRow.Storage, MTRow.SyntAcc, ExpenseDoc) Then
                                Throw New ASException(String.Format(Resources.Resources.ExistOutputForMTAndAcc, MTRow.MTCode, MTRow.SyntAcc, MTRow.Storage, BOS.CS().GetDocumentDescription(ExpenseDoc, DocumentDescriptionMode.TypeDateNum)))
                            End If
                        Next
                    End If

                    If mBaseDocument.DocType = DocumentType.MTOverheadExpDoc Then
                        ' For an overhead that wrote its own incoming rows, each lot it fed is
                        ' checked for a day on which other documents take out more than comes in.
                        If modDocs.ExistExpenseRowForMTOverheadExp(BOS, mBaseDocument.ISN) Then

                            Using SqlComm As New SqlCommand
                                With SqlComm
                                    .Connection = BOS.Connection
                                    ' No DISTINCT here, so a lot with several incoming rows from
                                    ' this overhead is checked once per row.
                                    .CommandText = " SELECT fPARTYBASE " &
                                                   " FROM MTHI " &
                                                   " WHERE fBASE = @Base AND fDBCR = 1 "

                                    .Parameters.Add("@Base", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                                    Using SQLReader As SqlDataReader = .ExecuteReader()
                                        With SQLReader
                                            While .Read()
                                                PartyBaseList.Add(.GetGuid(.GetOrdinal("fPARTYBASE")))
                                            End While
                                        End With
                                    End Using
                                End With
                            End Using

                            Using SqlComm As New SqlCommand
                                With SqlComm
                                    .Connection = BOS.Connection
                                    ' The same per-day query as in the lot-search branch. Each
                                    ' day's net is checked on its own.
                                    .CommandText = " SELECT H.fDATE, M.fMTCODE, H.fSTORAGE, H.fACC , " &
                                                   "isnull(SUM(H.fQTY * (CASE H.fDBCR WHEN 0 then -1 ELSE 1 END)), 0) AS QTY " &
                                                   " FROM MTHI AS H JOIN MATERIALS AS M ON H.fMTID = M.fMTID " &
                                                   " WHERE H.fPARTYBASE = @PartyBase AND H.fDATE >= @Date AND H.fBASE <> @DocISN " &
                                                   " GROUP BY H.fDATE, M.fMTCODE, H.fSTORAGE, H.fACC " &
                                                   " ORDER BY H.fDATE "
                                    .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = mBaseDocument.DocDate
                                    .Parameters.Add("@DocISN", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                                    .Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier)
                                    For Each Party In PartyBaseList

                                        .Parameters("@PartyBase").Value = Party

                                        Using SQLReader As SqlDataReader = .ExecuteReader()
                                            With SQLReader
                                                DocDateIndex = .GetOrdinal("fDATE")
                                                QTYIndex = .GetOrdinal("QTY")
                                                MTCodeIndex = .GetOrdinal("fMTCODE")
                                                StorageIndex = .GetOrdinal("fSTORAGE")
                                                AccIndex = .GetOrdinal("fACC")
                                                While .Read()
                                                    PartiesListRowOriginal = New PartyRowShort
                                                    PartiesListRowOriginal.DocDate = .GetDateTime(DocDateIndex)
                                                    PartiesListRowOriginal.PartyBase = Party
                                                    CurMTCode = .GetString(MTCodeIndex)
                                                    CurStorage = .GetString(StorageIndex)
                                                    PartiesListRowOriginal.Qty = .GetDecimal(QTYIndex)
                                                    PartiesListRowOriginal.SyntAcc = .GetString(AccIndex)

                                                    If PartiesListRowOriginal.Qty < 0 Then
                                                        Throw New ASException(String.Format(Resources.Resources.MTEgineInavidNegativeQTYByAcc, PartiesListRowOriginal.Qty, CurStorage, CurMTCode, PartiesListRowOriginal.DocDate.FormatDDMMYY, PartiesListRowOriginal.SyntAcc))
                                                    End If
                                                End While
                                            End With
                                        End Using
                                    Next
                                End With
                            End Using

                        ElseIf modDocs.ExistOpsWithPartyForMTOverheadExpDoc(BOS, mBaseDocument.DocDate, mBaseDocument.BaseISN) Then
                            ' An overhead without its own incoming rows is blocked when
                            ' ExistOpsWithPartyForMTOverheadExpDoc reports operations for its base
                            ' document. The base document is loaded here only to describe it in
                            ' the message.
                            Dim DocMTOverheadExp As Document = BOS.CS().LoadDocument(mBaseDocument.BaseISN, False)
                            If bForDraftMode Then
                                Throw New ASException(String.Format(Resources.Resources.PartyExistsOperationsForDraft, "(" & BOS.CS().GetPartyDocDescription(DocMTOverheadExp.DocType, DocMTOverheadExp.DocNum) & ", " & Core.Resources.DateShort & " " & mBaseDocument.DocDate.FormatDDMMYY & ")"))
                            Else
                                Throw New ASException(String.Format(Resources.Resources.PartyExistsOperations, "(" & BOS.CS().GetPartyDocDescription(DocMTOverheadExp.DocType, DocMTOverheadExp.DocNum) & ", " & Core.Resources.DateShort & " " & mBaseDocument.DocDate.FormatDDMMYY & ")"))
                            End If
                        End If

                    ElseIf mBaseDocument.DocType = DocumentType.MTImportDeclarationDoc Then
                        Dim DocISN As Guid = Guid.Empty

                        Using SqlComm As New SqlCommand()
                            With SqlComm
                                .Connection = BOS.Connection
                                .CommandTimeout = BOS.ReportQueryTimeout
                                ' Finds the first lot touched by this declaration that has a later
                                ' row matching the op condition built from the list, ignoring
                                ' shared rows -2. Any hit blocks deletion.
                                .CommandText = " SELECT TOP(1) fPARTYBASE " &
                                               " FROM MTHI " &
                                               " WHERE fPARTYBASE IN (" &
                                               "      SELECT DISTINCT fPARTYBASE FROM MTHI WHERE fBASE = @Base) " &
                                               " AND fDATE >= @Date AND fPARTYROW <> -2 " &
                                                                     StringExtension.CreateListCondition("- I O B", "fOP", " ", True)
                                ' The subquery collects every lot key this declaration touches.
                                ' The outer query then looks at all their rows from the document
                                ' date on.
                                .Parameters.Add("@Base", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = mBaseDocument.DocDate
                                Using SQLReader As SqlDataReader = .ExecuteReader()
                                    With SQLReader
                                        If .Read() Then
                                            DocISN = .GetGuid(.GetOrdinal("fPARTYBASE"))
                                        End If
                                    End With
                                End Using
                            End With
                        End Using

                        ' Guid.Empty here means no row was read, so deletion may go on.
                        If DocISN <> Guid.Empty Then
                            ' The lot key found is loaded as a document only to describe it in the
                            ' message.
                            Dim DocMTImportDeclarationDoc As Document = BOS.CS().LoadDocument(DocISN, False)
                            If bForDraftMode Then
                                Throw New ASException(String.Format(Resources.Resources.PartyExistsOperationsForDraft, "(" & BOS.CS().GetPartyDocDescription(DocMTImportDeclarationDoc.DocType, DocMTImportDeclarationDoc.DocNum) & ", " & Core.Resources.DateShort & " " & Curdoc.DocDate.FormatDDMMYY & ")"))
                            Else
                                Throw New ASException(String.Format(Resources.Resources.PartyExistsOperations, "(" & BOS.CS().GetPartyDocDescription(DocMTImportDeclarationDoc.DocType, DocMTImportDeclarationDoc.DocNum) & ", " & Core.Resources.DateShort & " " & Curdoc.DocDate.FormatDDMMYY & ")"))
                            End If
                        End If
                    End If
                ElseIf mBaseDocument.DocType = DocumentType.MTVATCorrectionDoc AndAlso Not mBaseDocument.IsDraft Then
                    ' For a VAT correction, expenses or later VAT corrections built on the
                    ' corrected VAT block deletion.
                    For Each MTRow In MTAverageList
                        ' Method "5" rows are checked for later expenses, and below for later VAT
                        ' corrections, at their storage and account.
                        If modDocs.ExistExpensesForStorageAndAccForDraft(BOS, mBaseDocument.ISN, mBaseDocument.DocDate, MTRow.MTID, MTRow.Storage, MTRow.SyntAcc, LastOpDoc) Then
                            Throw New ASException(String.Format(Resources.Resources.ExistOutputForMTAndAcc, MTRow.MTCode, MTRow.SyntAcc, MTRow.Storage, BOS.CS().GetDocumentDescription(LastOpDoc, DocumentDescriptionMode.TypeDateNum)))
                        End If
                        Dim docDate As Date
                        If (modDocs.ExistsVATCorrForStorageAndAccAtLaterDate(BOS, mBaseDocument.ISN, mBaseDocument.DocDate, MTRow.MTID, MTRow.Storage, MTRow.SyntAcc, docDate)) Then
                            Throw New ASException(String.Format(Resources.Resources.VATCorrectionExistsOnDateForMTAndAcc, MTRow.MTCode, MTRow.SyntAcc, MTRow.Storage, (docDate.FormatDDMMYY)))
                        End If

                    Next

                    ' Rows of other methods are checked per lot for later expenses and for later
                    ' VAT corrections.
                    If MTFIFOLIFOList.Count > 0 Then
                        For Each MTRow In MTFIFOLIFOList
                            If (modDocs.ExistsExpensesWithPartyAtLaterDateForDraft(BOS, mBaseDocument.DocDate, mBaseDocument.DocOrderNum, MTRow.Base, MTRow.Row, LastOpDoc)) Then
                                Dim doc As Guid = GetPartyDocument(BOS, MTRow.Base, MTRow.Row)
                                Throw New ASException(String.Format(Resources.Resources.ExistsOpAtLaterDateWithParty, BOS.CS.GetDocumentDescription(doc, DocumentDescriptionMode.TypeDateNum), BOS.CS().GetDocumentDescription(LastOpDoc, DocumentDescriptionMode.TypeDateNum)))
                            End If
                            Dim docDate As Date
                            If (modDocs.ExistsVATCorrWithPartyAtLaterDate(BOS, mBaseDocument.ISN, mBaseDocument.DocDate, MTRow.Base, MTRow.Row, docDate)) Then
                                Dim doc As Guid = GetPartyDocument(BOS, MTRow.Base, MTRow.Row)
                                Throw New ASException(String.Format(Resources.Resources.VATCorrectionExistsOnDateForParty, BOS.CS.GetDocumentDescription(doc, DocumentDescriptionMode.TypeDateNum), (docDate.FormatDDMMYY)))
                            End If
                        Next
                    End If
                ElseIf mBaseDocument.DocType = DocumentType.MTMoveDoc AndAlso Not mBaseDocument.IsDraft Then
                    ' Moves that are not drafts go through the same balance replay as linked
                    ' customer returns.
                    DeleteMTMoveAndMTReturnTrans()
                Else
                    ' Reached by every remaining document type and by drafts of the types above.
                    ' Only the income-and-expense and cost-or-VAT checks run.
                    If MTAverageList.Count > 0 Then
                        For Each MTRow In MTAverageList
                            If (modDocs.ExistIncomeAndExpenseForStorageAndAcc(BOS, mBaseDocument.ISN, mBaseDocument.DocDate, MTRow.MTID, MTRow.Storage, MTRow.SyntAcc, LastReturnExpDoc, LastOpDoc)) Then
                                Throw New ASException(String.Format(Resources.Resources.ExistInputAndOutputForMTAndAcc, MTRow.MTCode, MTRow.SyntAcc, MTRow.Storage, (mBaseDocument.DocDate.FormatDDMMYY), BOS.CS().GetDocumentDescription(LastOpDoc, DocumentDescriptionMode.TypeDateNum), BOS.CS().GetDocumentDescription(LastReturnExpDoc, DocumentDescriptionMode.TypeDateNum)))
                            End If
                            If modDocs.ExistOpAffectingCostOrVATForStorageAndAcc(BOS, mBaseDocument.DocDate, mBaseDocument.DocOrderNum, MTRow.MTID, MTRow.Storage, MTRow.SyntAcc, LastOpDoc) Then
                                Throw New ASException(String.Format(Resources.Resources.ExistOpAffectingCostOrVATForMTAndAcc, MTRow.MTCode, MTRow.SyntAcc, MTRow.Storage, (BOS.CS().GetDocumentDescription(LastOpDoc, DocumentDescriptionMode.TypeDateNum))))
                            End If

                        Next
                    End If
                    If MTFIFOLIFOList.Count > 0 Then
                        For Each MTRow In MTFIFOLIFOList
                            If modDocs.ExistOpAffectingCostOrVATForParty(BOS, mBaseDocument.DocDate, MTRow.Base, MTRow.Row, LastOpDoc) Then
                                Dim doc As Guid = GetPartyDocument(BOS, MTRow.Base, MTRow.Row)
                                Throw New ASException(String.Format(Resources.Resources.ExistsOpAtLaterDateWithParty, BOS.CS.GetDocumentDescription(doc, DocumentDescriptionMode.TypeDateNum), BOS.CS().GetDocumentDescription(LastOpDoc, DocumentDescriptionMode.TypeDateNum)))
                            End If
                        Next
                    End If


                End If
            End If

            ' No delete runs unless every check above has passed, so a refused deletion leaves all
            ' rows in place.
            Using com = New SqlCommand()
                With com


                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    ' The draft list is deleted first, then MTHI rows, then SALES rows. The same
                    ' @ISN parameter serves all three procedures.
                    .CommandText = "asp_deleteMTExpDraftList"
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                    .ExecuteNonQuery()

                    .CommandText = "asp_deleteMTHIRow"

                    ' Added only now because asp_deleteMTExpDraftList takes @ISN alone.
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                    .ExecuteNonQuery()
                    ' SALES rows exist only for invoices and customer returns.
                    If SettingsHelper.Inlist(mBaseDocument.DocType, DocumentType.MTInvoiceDoc, DocumentType.MTInvoiceRetailDoc, DocumentType.MTReturnFromCustomerDoc) Then
                        .CommandText = "asp_deleteSALESRow"
                        .ExecuteNonQuery()
                    End If
                    ' The output value is read after every procedure on this command has run.
                    rowsDeleted = (CInt(.Parameters("@RowCount").Value) > 0)
                End With
            End Using

            ' Runs after the deletes. MTFIFOLIFOList was read before them, so it still lists the
            ' removed rows.
            Using SqlComm As New SqlCommand()
                With SqlComm
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_editPartyExpiredDate"

                    .Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier)
                    .Parameters.Add("@PartyRow", SqlDbType.Int)
                    ' Reopening sets the maximum operation date, and the expiry document key sent
                    ' is this document's DocISN.
                    .Parameters.Add("@ExpiredDate", SqlDbType.SmallDateTime).Value = CommonConstants.maxOPDate
                    .Parameters.Add("@ExpiredDocISN", SqlDbType.UniqueIdentifier).Value = mBaseDocument.DocISN

                    ' Undoes what Expense did: lots this document emptied and closed are reopened
                    ' with the maximum operation date.
                    Select Case mBaseDocument.DocType
                        ' Every lot with an outgoing row of this document is reopened, whether or
                        ' not Expense had closed it.
                        Case DocumentType.MTExpenseDoc, DocumentType.MTInvoiceDoc, DocumentType.MTInvoiceRetailDoc, DocumentType.MTDeComplectationDoc,
                             DocumentType.MTComplectationDoc, DocumentType.QWExploitDoc
                            For Each MTRow In MTFIFOLIFOList
                                If Not MTRow.DbCr Then
                                    .Parameters("@PartyBase").Value = MTRow.Base
                                    .Parameters("@PartyRow").Value = MTRow.Row
                                    .ExecuteNonQuery()
                                End If
                            Next
                        Case DocumentType.MTOverheadExpDoc, DocumentType.MTMoveDoc, DocumentType.MTRevaluationDoc
                            ' For these types, lots are reopened only when the party-document
                            ' branch above ran its lot search.
                            If partySearchIsNeeded Then
                                For Each MTRow In MTFIFOLIFOList
                                    If Not MTRow.DbCr Then
                                        .Parameters("@PartyBase").Value = MTRow.Base
                                        .Parameters("@PartyRow").Value = MTRow.Row
                                        .ExecuteNonQuery()
                                    End If
                                Next
                            End If
                    End Select

                End With
            End Using

            Return rowsDeleted
        End Function

        ''' <summary>
        ''' Reads every MTHI row of this document with its material's method and appends it to one
        ''' of the two lists. The lists are added to, not replaced, so callers pass empty ones.
        ''' </summary>
        Private Sub GetDocMTLIST(ByRef MTAverageList As List(Of MTHIRow), ByRef MTFIFOLIFOList As List(Of MTHIRow))
            Dim ExpMethodIndex As Integer
            Dim MTCodeIndex As Integer
            Dim MTIDIndex As Integer
            Dim AccIndex As Integer
            Dim StorageIndex As Integer
            Dim DBCrIndex As Integer
            Dim PartyBaseIndex As Integer
            Dim PartyRowIndex As Integer
            Dim MTAverageSingleRow As MTHIRow
            Dim MTFIFOLIFOSingleRow As MTHIRow

            Using com As New SqlCommand()
                With com
                    .Connection = BOS.Connection
                    .CommandTimeout = BOS.ReportQueryTimeout
                    ' Joins MATERIALS for code and method, so rows are sorted by the material's
                    ' present method, not the one in force when they were written.
                    .CommandText = "SELECT H.fPARTYBASE, H.fPARTYROW, M.fMTCODE, M.fMTID, H.fACC " &
                                   "    , H.fSTORAGE, M.fEXPMETHOD, H.fDBCR " &
                                   "   FROM MTHI AS H JOIN MATERIALS AS M " &
                                   "   ON H.fMTID = M.fMTID " &
                                   "   WHERE H.fBASE = @ISN "
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN

                    Using SQLReader As SqlDataReader = .ExecuteReader()
                        With SQLReader
                            DBCrIndex = .GetOrdinal("fDBCR")
                            PartyBaseIndex = .GetOrdinal("fPARTYBASE")
                            PartyRowIndex = .GetOrdinal("fPARTYROW")
                            ExpMethodIndex = .GetOrdinal("fEXPMETHOD")
                            MTCodeIndex = .GetOrdinal("fMTCODE")
                            MTIDIndex = .GetOrdinal("fMTID")
                            AccIndex = .GetOrdinal("fACC")
                            StorageIndex = .GetOrdinal("fSTORAGE")

                            While .Read()
                                ' Method "5" rows go to the average list. Every other value,
                                ' including an empty method, goes to the other list.
                                If .GetString(ExpMethodIndex) = "5" Then
                                    MTAverageSingleRow = New MTHIRow
                                    ' fDBCR is read as a Boolean, True for incoming rows, matching
                                    ' the DBCR values the writers send.
                                    MTAverageSingleRow.DbCr = .GetBoolean(DBCrIndex)
                                    MTAverageSingleRow.Base = .GetGuid(PartyBaseIndex)
                                    MTAverageSingleRow.Row = .GetInt32(PartyRowIndex)
                                    MTAverageSingleRow.Storage = .GetString(StorageIndex)
                                    MTAverageSingleRow.MTID = .GetInt32(MTIDIndex)
                                    MTAverageSingleRow.MTCode = .GetString(MTCodeIndex)
                                    MTAverageSingleRow.SyntAcc = .GetString(AccIndex)
                                    MTAverageList.Add(MTAverageSingleRow)
                                Else
                                    MTFIFOLIFOSingleRow = New MTHIRow()
                                    MTFIFOLIFOSingleRow.DbCr = .GetBoolean(DBCrIndex)
                                    MTFIFOLIFOSingleRow.Base = .GetGuid(PartyBaseIndex)
                                    MTFIFOLIFOSingleRow.Row = .GetInt32(PartyRowIndex)
                                    MTFIFOLIFOSingleRow.Storage = .GetString(StorageIndex)
                                    MTFIFOLIFOSingleRow.MTID = .GetInt32(MTIDIndex)
                                    MTFIFOLIFOSingleRow.MTCode = .GetString(MTCodeIndex)
                                    MTFIFOLIFOSingleRow.SyntAcc = .GetString(AccIndex)
                                    MTFIFOLIFOList.Add(MTFIFOLIFOSingleRow)
                                End If

                            End While

                        End With
                    End Using
                End With
            End Using

        End Sub

        ''' <summary>
        ''' Deletion checks for moves and linked customer returns. Method "5" rows are checked per
        ''' storage and account. Other lots are checked by replaying each later day's net movement
        ''' from the balance before the document date.
        ''' </summary>
        Private Sub DeleteMTMoveAndMTReturnTrans()
            ' Pairs of one day's net quantity and its date for a single lot, rebuilt for each
            ' incoming row.
            Dim expensesDict As New List(Of KeyValuePair(Of Decimal, Date))

            Dim currentQty As Decimal
            Dim LastReturnExpDoc As Guid = Guid.Empty
            Dim LastOpDoc As Guid = Guid.Empty
            Dim MTAverageList As New List(Of MTHIRow)
            Dim MTFIFOLIFOList As New List(Of MTHIRow)
            Dim PartyBaseList As New List(Of Guid)

            Dim DocDateIndex As Integer
            Dim MTCodeIndex As Integer
            Dim QTYIndex As Integer

            Dim CurMTCode As String = ""

            Dim PartiesListRowOriginal As New PartyRowShort

            ' Reads the document's rows again into fresh lists, independent of the lists
            ' DeleteTrans built.
            GetDocMTLIST(MTAverageList, MTFIFOLIFOList)

            ' The method "5" part repeats the storage-and-account checks DeleteTrans makes for
            ' party documents with average rows.
            If MTAverageList.Count > 0 Then
                For Each MTRow In MTAverageList
                    If MTRow.DbCr Then
                        If modDocs.ExistExpensesForStorageAndAcc(BOS, mBaseDocument.ISN, mBaseDocument.DocDate, MTRow.MTID, MTRow.Storage, MTRow.SyntAcc, LastReturnExpDoc) Then
                            Throw New ASException(String.Format(Resources.Resources.ExistOutputForMTAndAcc, MTRow.MTCode, MTRow.SyntAcc, MTRow.Storage, BOS.CS().GetDocumentDescription(LastReturnExpDoc, DocumentDescriptionMode.TypeDateNum)))
                        End If
                    Else
                        If modDocs.ExistIncomeAndExpenseForStorageAndAcc(BOS, mBaseDocument.ISN, mBaseDocument.DocDate, MTRow.MTID, MTRow.Storage, MTRow.SyntAcc, LastReturnExpDoc, LastOpDoc) Then
                            Throw New ASException(String.Format(Resources.Resources.ExistInputAndOutputForMTAndAcc, MTRow.MTCode, MTRow.SyntAcc, MTRow.Storage, (mBaseDocument.DocDate.FormatDDMMYY), BOS.CS().GetDocumentDescription(LastOpDoc, DocumentDescriptionMode.TypeDateNum), BOS.CS().GetDocumentDescription(LastReturnExpDoc, DocumentDescriptionMode.TypeDateNum)))
                        End If
                    End If

                    If modDocs.ExistOpAffectingCostOrVATForStorageAndAcc(BOS, mBaseDocument.DocDate, mBaseDocument.DocOrderNum, MTRow.MTID, MTRow.Storage, MTRow.SyntAcc, LastReturnExpDoc) Then
                        Throw New ASException(String.Format(Resources.Resources.ExistOpAffectingCostOrVATForMTAndAcc, MTRow.MTCode, MTRow.SyntAcc, MTRow.Storage, BOS.CS().GetDocumentDescription(LastReturnExpDoc, DocumentDescriptionMode.TypeDateNum)))
                    End If
                Next
                Dim ExpenseQTY As Decimal = 0
                Dim Summ As Decimal = 0

                Using SqlComm As New SqlCommand
                    With SqlComm
                        .Connection = BOS.Connection
                        ' Groups by date and material code only, since storage and account are
                        ' fixed by the parameters.
                        .CommandText = " SELECT H.fDATE, M.fMTCODE , " &
                                       "isnull(SUM(H.fQTY * (CASE H.fDBCR WHEN 0 then -1 ELSE 1 END)), 0) AS QTY " &
                                       " FROM MTHI AS H JOIN MATERIALS AS M ON H.fMTID = M.fMTID " &
                                       " WHERE H.fMTID = @MTID AND H.fSTORAGE = @Storage AND H.fACC = @Acc " &
                                       "   AND H.fDATE >= @Date AND H.fBASE <> @DocISN " &
                                       " GROUP BY H.fDATE, M.fMTCODE " &
                                       " ORDER BY H.fDATE "
                        .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = mBaseDocument.DocDate
                        .Parameters.Add("@DocISN", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                        .Parameters.Add("@Storage", SqlDbType.NChar, 3)
                        .Parameters.Add("@MTID", SqlDbType.Int)
                        .Parameters.Add("@Acc", SqlDbType.NVarChar, 12)
                        For Each MTRow In MTAverageList
                            If MTRow.DbCr Then
                                ' The remainder is fetched again for each incoming row before that
                                ' row's later days are added.
                                BOS.CS().GetMTRemByStorageAndAcc(MTRow.Storage, MTRow.MTID, MTRow.SyntAcc, mBaseDocument.DocDate, Summ, ExpenseQTY)
                                .Parameters("@MTID").Value = MTRow.MTID
                                .Parameters("@Storage").Value = MTRow.Storage
                                .Parameters("@Acc").Value = MTRow.SyntAcc

                                Using SQLReader As SqlDataReader = .ExecuteReader()
                                    With SQLReader
                                        DocDateIndex = .GetOrdinal("fDATE")
                                        QTYIndex = .GetOrdinal("QTY")
                                        MTCodeIndex = .GetOrdinal("fMTCODE")

                                        While .Read()
                                            PartiesListRowOriginal = New PartyRowShort
                                            PartiesListRowOriginal.DocDate = .GetDateTime(DocDateIndex)
                                            PartiesListRowOriginal.PartyBase = MTRow.Base
                                            CurMTCode = .GetString(MTCodeIndex)
                                            PartiesListRowOriginal.Qty = .GetDecimal(QTYIndex)
                                            PartiesListRowOriginal.SyntAcc = MTRow.SyntAcc

                                            ExpenseQTY += PartiesListRowOriginal.Qty
                                            If ExpenseQTY < 0 Then
                                                Throw New ASException(String.Format(Resources.Resources.MTEgineInavidNegativeQTYByAcc, ExpenseQTY, MTRow.Storage, CurMTCode, PartiesListRowOriginal.DocDate.FormatDDMMYY, MTRow.SyntAcc))
                                            End If

                                        End While
                                    End With
                                End Using
                            End If
                        Next
                    End With
                End Using


            End If

            ' Every row of another method, incoming or outgoing, must first pass the cost-or-VAT
            ' check for its lot.
            If MTFIFOLIFOList.Count > 0 Then
                For Each MTRow In MTFIFOLIFOList
                    If modDocs.ExistOpAffectingCostOrVATForParty(BOS, mBaseDocument.DocDate, MTRow.Base, MTRow.Row, LastOpDoc) Then
                        Dim doc As Guid = GetPartyDocument(BOS, MTRow.Base, MTRow.Row)
                        Throw New ASException(String.Format(Resources.Resources.ExistsOpAtLaterDateWithParty, BOS.CS.GetDocumentDescription(doc, DocumentDescriptionMode.TypeDateNum), BOS.CS().GetDocumentDescription(LastOpDoc, DocumentDescriptionMode.TypeDateNum)))
                    End If
                Next
                Dim Curdoc As Document = mBaseDocument

                ' Only incoming rows are replayed, since only removing them lowers the lot's later
                ' balances.
                For Each MTRow In MTFIFOLIFOList
                    If MTRow.DbCr Then
                        ' Cleared so each lot's days start from an empty list.
                        expensesDict.Clear()
                        Using SqlComm As New SqlCommand
                            With SqlComm
                                .Connection = BOS.Connection
                                ' Balance before the document date. An aggregate without GROUP BY
                                ' always yields one row, so currentQty is set anew for each lot.
                                .CommandText = " SELECT  isnull(SUM(fQTY * (CASE fDBCR WHEN 0 then -1 ELSE 1 END)),0) AS QTY " &
                                               " FROM MTHI " &
                                               " WHERE fSTORAGE = @Storage AND fMTID = @MTID " &
                                               "   AND fPARTYBASE = @PartyBase AND fPARTYROW = @PartyRow " &
                                               "   AND fDATE < @Date AND fACC = @Acc "

                                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = mBaseDocument.DocDate
                                .Parameters.Add("@MTID", SqlDbType.Int).Value = MTRow.MTID
                                .Parameters.Add("@Storage", SqlDbType.NChar, 3).Value = MTRow.Storage
                                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = MTRow.SyntAcc
                                .Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = MTRow.Base
                                .Parameters.Add("@PartyRow", SqlDbType.Int).Value = MTRow.Row

                                Using SqlReader As SqlDataReader = .ExecuteReader()
                                    With SqlReader
                                        If .Read() Then
                                            currentQty = .GetDecimal(.GetOrdinal("QTY"))
                                        End If
                                    End With
                                End Using
                            End With
                        End Using

                        Using SqlComm As New SqlCommand
                            With SqlComm
                                .Connection = BOS.Connection
                                ' Later days from the document date on, excluding this document's
                                ' own rows, in date order for the running total.
                                .CommandText = " SELECT fDATE , ISNULL(SUM(fQTY * (CASE fDBCR WHEN 0 then -1 ELSE 1 END)),0) AS QTY " &
                                               " FROM MTHI " &
                                               " WHERE fSTORAGE = @Storage AND fMTID = @MTID " &
                                               "   AND fPARTYBASE = @PartyBase AND fPARTYROW = @PartyRow " &
                                               "   AND fDATE >= @Date AND fACC = @Acc AND fBASE <> @DocISN " &
                                               " GROUP by fDATE " &
                                               " ORDER BY fDATE "
                                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = mBaseDocument.DocDate
                                .Parameters.Add("@MTID", SqlDbType.Int).Value = MTRow.MTID
                                .Parameters.Add("@Storage", SqlDbType.NChar, 3).Value = MTRow.Storage
                                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = MTRow.SyntAcc
                                .Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = MTRow.Base
                                .Parameters.Add("@PartyRow", SqlDbType.Int).Value = MTRow.Row
                                .Parameters.Add("@DocISN", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN

                                Using SqlReader As SqlDataReader = .ExecuteReader()
                                    With SqlReader
                                        While .Read()
                                            expensesDict.Add(New KeyValuePair(Of Decimal, Date)(.GetDecimal(.GetOrdinal("QTY")), .GetDateTime(.GetOrdinal("fDATE"))))
                                        End While
                                    End With
                                End Using

                                ' Running total over later days, excluding this document. Example:
                                ' 5 before the date and later days of -3 and -4 give 2 and then
                                ' -2, so the delete is refused with the second date.
                                For Each expenseItem In expensesDict
                                    currentQty += expenseItem.Key
                                    If currentQty < 0 Then
                                        ' The material code for the message is looked up from the
                                        ' material id here.
                                        Throw New ASException(String.Format(Resources.Resources.MTEgineInavidNegativeQTYByAcc, currentQty, MTRow.Storage, modDocs.GetMaterialCodeFromMaterialID(BOS, MTRow.MTID, Nothing), expenseItem.Value.FormatDDMMYY(), MTRow.SyntAcc))
                                    End If
                                Next

                            End With
                        End Using

                    End If
                Next

            End If

        End Sub

        ''' <summary>
        ''' Rewrites the header fields and the partner or other corresponding object on every MTHI
        ''' row of the document; amounts and quantities are left unchanged.
        ''' </summary>
        Protected Friend Sub UpdateMTHIRows(PartnerID As Integer, OtherCorObject As String)
            ' Goes through asp_updateMTHIRow with this document's ISN, header fields, current
            ' user, partner and corresponding object.
            Using SqlComm As New SqlCommand
                With SqlComm
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandTimeout = BOS.ReportQueryTimeout
                    .CommandText = "asp_updateMTHIRow"

                    With .Parameters
                        .Add("@Base", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                        .Add("@DocNum", SqlDbType.NVarChar, 13).Value = mBaseDocument.DocNum
                        .Add("@Comment", SqlDbType.NVarChar, 255).Value = mBaseDocument.Comment
                        .Add("@UserID", SqlDbType.SmallInt).Value = BOS.ConnectionManager.UserId

                        .Add("@PartIdCorObject", SqlDbType.Int).Value = PartnerID
                        .Add("@OtherCorObject", SqlDbType.NVarChar, 12).Value = OtherCorObject
                        .Add("@Analytic1", SqlDbType.NVarChar, 12).Value = mBaseDocument.AnalyticGroup1
                        .Add("@Analytic2", SqlDbType.NVarChar, 12).Value = mBaseDocument.AnalyticGroup2
                    End With

                    .ExecuteNonQuery()

                End With
            End Using
        End Sub

        ''' <summary>
        ''' Refreshes the same header fields without touching the partner or corresponding object.
        ''' </summary>
        Protected Friend Sub UpdateMTHIRows()
            ' A plain UPDATE on every MTHI row whose fBASE is this document. fUSERID becomes the
            ' current user.
            Using SqlComm As New SqlCommand
                With SqlComm
                    .Connection = BOS.Connection
                    .CommandTimeout = BOS.ReportQueryTimeout
                    .CommandText = "UPDATE MTHI " &
                                   "SET fDOCNUM = @DocNum , fCOMMENT = @Comment , " &
                                   "fANALYTIC1 = @Analytic1 , fANALYTIC2 = @Analytic2 , " &
                                   "fUSERID = @UserID " &
                                   " WHERE fBASE = @Base "
                    With .Parameters
                        .Add("@Base", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                        .Add("@DocNum", SqlDbType.NVarChar, 13).Value = mBaseDocument.DocNum
                        .Add("@Comment", SqlDbType.NVarChar, 255).Value = mBaseDocument.Comment
                        .Add("@Analytic1", SqlDbType.NVarChar, 12).Value = mBaseDocument.AnalyticGroup1
                        .Add("@Analytic2", SqlDbType.NVarChar, 12).Value = mBaseDocument.AnalyticGroup2
                        .Add("@UserID", SqlDbType.SmallInt).Value = BOS.ConnectionManager.UserId
                    End With

                    .ExecuteNonQuery()

                End With
            End Using
        End Sub

        ''' <summary>
        ''' Sets the partner on every lot whose global lot is this document at the given row.
        ''' </summary>
        Protected Friend Sub UpdateParty(PartnerID As Integer, PartyRow As Integer)
            Using SqlComm As New SqlCommand
                With SqlComm
                    .Connection = BOS.Connection
                    .CommandTimeout = BOS.ReportQueryTimeout
                    .CommandText = " UPDATE PARTIES " &
                                   " SET fPARTID = @PartID " &
                                   " WHERE fGLOBALPARTYBASE = @PartyBase AND fGLOBALPARTYROW = @PartyRow"
                    ' The global lot key is this document's ISN. Only lots at the given global row
                    ' change.
                    .Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                    .Parameters.Add("@PartyRow", SqlDbType.Int).Value = PartyRow
                    .Parameters.Add("@PartID", SqlDbType.Int).Value = PartnerID

                    .ExecuteNonQuery()

                End With
            End Using
        End Sub

        ''' <summary>
        ''' A blank currency passes and a given one must exist; storage is required and must exist.
        ''' </summary>
        Protected Friend Sub CheckParamValues(Storage As String, Curr As String)

            ' The currency check runs first, so a bad currency is reported even when the storage
            ' is also blank.
            If Not String.IsNullOrWhiteSpace(Curr) AndAlso BOS.Cache.Currencies().GetCurrencyByCode(Curr, True) Is Nothing Then
                Throw New ASException(String.Format(Core.Resources.CurrMTHiNotExist, Curr.Trim))
            End If
            If String.IsNullOrWhiteSpace(Storage) Then
                Throw New ASException(Core.Resources.ValidateEmptyStorage)
            End If

            If BOS.Cache.Storages().GetStorageByCode(Storage, True) Is Nothing Then
                Throw New ASException(String.Format(Resources.Resources.StorageNotExist, Storage.Trim))
            End If


        End Sub
        ''' <summary>
        ''' Predicate for RemoveAll that matches lots from which nothing is taken.
        ''' </summary>
        Private Function FindZeroQtyInList(xRow As PartyRow) As Boolean
            ' Used by RemoveAll after both selection paths, so rows with ExpQty zero never reach
            ' the writers.
            Return (xRow.ExpQty = 0)
        End Function

        ''' <summary>
        ''' State for FindRowInListBySyntAcc, which List.FindAll has no way to pass in. All three
        ''' fields must be set before each FindAll call.
        ''' </summary>
        Private mPartyBase As Guid
        Private mPartyRow As Integer
        Private mSyntAcc As String
        Private Function FindRowInListBySyntAcc(xRow As PartyRowShort) As Boolean
            ' An exact match on key, row and account. Rows of the same lot on another account are
            ' not replayed.
            Return xRow.PartyBase = mPartyBase AndAlso xRow.PartyRow = mPartyRow AndAlso xRow.SyntAcc = mSyntAcc
        End Function

        ''' <summary>
        ''' Lots picked by hand for the document. Expense reads them when AutoSelectedParty is False
        ''' and matches them to a grid row there.
        ''' </summary>
        Private mMTExpSelectedPartiesList As List(Of PartyRow)
        ''' <summary>
        ''' Set by the caller before Expense runs with AutoSelectedParty False. The getter returns
        ''' the same list object, not a copy.
        ''' </summary>
        Protected Friend Property MTExpSelectedPartiesList() As List(Of PartyRow)
            Get
                Return mMTExpSelectedPartiesList
            End Get
            Set(ByVal value As List(Of PartyRow))
                mMTExpSelectedPartiesList = value
            End Set
        End Property

        ''' <summary>
        ''' Writes one outgoing row (DBCR False) for a consumed lot. For op "W", CurCostSumm takes
        ''' the sale amount in the other currency and CurSumm is zero. Otherwise CurCostSumm repeats
        ''' the cost and CurSumm carries the sale amount.
        ''' </summary>
        Private Sub StoreToTableExpRow(Storage As String, MTID As Integer, Curr As String, PartnerID As Integer, ExpenseSyntAcc As String, Row As PartyRow, OpCode As String)

            Using SqlComm As New SqlCommand
                With SqlComm
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_addMTHIRow"
                    .Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = Row.Base
                    .Parameters.Add("@PartyRow", SqlDbType.Int).Value = Row.Row
                    .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = mBaseDocument.DocDate
                    .Parameters.Add("@OrderNum", SqlDbType.Int).Value = mBaseDocument.DocOrderNum
                    .Parameters.Add("@MTID", SqlDbType.Int).Value = MTID
                    .Parameters.Add("@Storage", SqlDbType.NChar, 3).Value = Storage
                    ' The row is booked on the lot's own account, while ExpenseSyntAcc goes to
                    ' OtherCorObject.
                    .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = Row.SyntAcc
                    .Parameters.Add("@Analytic1", SqlDbType.NVarChar, 12).Value = mBaseDocument.AnalyticGroup1
                    .Parameters.Add("@Analytic2", SqlDbType.NVarChar, 12).Value = mBaseDocument.AnalyticGroup2
                    .Parameters.Add("@Qty", SqlDbType.Money).Value = Row.ExpQty
                    .Parameters.Add("@CostSumm", SqlDbType.Money).Value = Row.ExpSumma
                    ' ExpVATSumm is the lot's whole VAT when fully drained and a rounded share
                    ' otherwise.
                    .Parameters.Add("@CostVATSumm", SqlDbType.Money).Value = Row.ExpVATSumm
                    .Parameters.Add("@Summ", SqlDbType.Money).Value = Row.SaleSumm
                    .Parameters.Add("@VATSumm", SqlDbType.Money).Value = Row.SaleVATSumm


                    .Parameters.Add("@Cur", SqlDbType.NChar, 3).Value = Curr
                    If OpCode = "W" Then
                        .Parameters.Add("@CurCostSumm", SqlDbType.Money).Value = Row.SaleCurrSumm
                        .Parameters.Add("@CurSumm", SqlDbType.Money).Value = 0
                    Else
                        .Parameters.Add("@CurCostSumm", SqlDbType.Money).Value = Row.ExpSumma
                        .Parameters.Add("@CurSumm", SqlDbType.Money).Value = Row.SaleCurrSumm
                    End If

                    ' False marks the outgoing row, which every balance query here counts as
                    ' negative.
                    .Parameters.Add("@DBCR", SqlDbType.Bit).Value = False
                    .Parameters.Add("@BASE", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                    .Parameters.Add("@Trans", SqlDbType.SmallInt).Value = mTransNum
                    ' RowID is the plain grid row. IncomeForMove writes the receiving side at grid
                    ' row plus 15000.
                    .Parameters.Add("@RowID", SqlDbType.Int).Value = Row.GridRow
                    .Parameters.Add("@DocNum", SqlDbType.NVarChar, 13).Value = mBaseDocument.DocNum
                    .Parameters.Add("@Comment", SqlDbType.NVarChar, 255).Value = mBaseDocument.Comment
                    .Parameters.Add("@UserID", SqlDbType.SmallInt).Value = BOS.ConnectionManager.UserId
                    .Parameters.Add("@Op", SqlDbType.Char, 1).Value = OpCode
                    .Parameters.Add("@PartIdCorObject", SqlDbType.Int).Value = PartnerID
                    .Parameters.Add("@OtherCorObject", SqlDbType.NVarChar, 12).Value = ExpenseSyntAcc

                    .ExecuteNonQuery()
                    mTransNum += CShort(1)

                End With
            End Using
        End Sub

        ''' <summary>
        ''' A lot as used by expense selection. Qty and Summa are the balance and cost on hand, the
        ''' Exp fields hold what this document takes, and the Sale fields hold its share of the sale
        ''' amounts.
        ''' </summary>
        Public Class PartyRow
            Public Property Base As Guid
            Public Property Row As Integer
            Public Property Qty As Decimal
            Public Property IncomeDate As Date
            Public Property OrderNum As Integer
            ''' <summary>
            ''' Unit cost rounded to two places. It is filled only on the automatic path; the
            ''' writers use Summa and ExpSumma instead.
            ''' </summary>
            Public Property Cost As Decimal
            Public Property Summa As Decimal
            Public Property VATSumm As Decimal
            Public Property ExpQty As Decimal
            Public Property ExpSumma As Decimal
            Public Property ExpVATSumm As Decimal
            Public Property MTID As Integer
            Public Property GridRow As Integer
            Public Property SyntAcc As String
            Public Property Comment As String
            Public Property SaleSumm As Decimal
            Public Property SaleVATSumm As Decimal
            Public Property SaleCurrSumm As Decimal
            ''' <summary>
            ''' Set to the document date for lots queued for closing. The close call itself sends
            ''' the document date, not this value.
            ''' </summary>
            Public Property ExpiredDate As Date


            ''' <summary>
            ''' Copies every property. All of them are value types or strings, so the copy shares no
            ''' mutable state with the original.
            ''' </summary>
            Public Function Clone() As PartyRow
                Return New PartyRow With {
                    .Base = Me.Base,
                    .Row = Me.Row,
                    .Qty = Me.Qty,
                    .IncomeDate = Me.IncomeDate,
                    .OrderNum = Me.OrderNum,
                    .Cost = Me.Cost,
                    .Summa = Me.Summa,
                    .ExpQty = Me.ExpQty,
                    .ExpSumma = Me.ExpSumma,
                    .MTID = Me.MTID,
                    .GridRow = Me.GridRow,
                    .SyntAcc = Me.SyntAcc,
                    .Comment = Me.Comment,
                    .ExpVATSumm = Me.ExpVATSumm,
                    .VATSumm = Me.VATSumm,
                    .SaleSumm = Me.SaleSumm,
                    .SaleVATSumm = Me.SaleVATSumm,
                    .SaleCurrSumm = Me.SaleCurrSumm,
                    .ExpiredDate = Me.ExpiredDate
                }
            End Function
        End Class

        ''' <summary>
        ''' One MTHI row of a document as read by GetDocMTLIST; DbCr True means incoming.
        ''' </summary>
        Public Class MTHIRow
            ''' <summary>
            ''' GetDocMTLIST fills Base, Row, Storage, MTID, MTCode, SyntAcc and DbCr. The other
            ''' properties keep their defaults there.
            ''' </summary>
            Public Property Base As Guid
            Public Property Row As Integer
            Public Property DocDate As Date
            Public Property Storage As String
            Public Property MTID As Integer
            Public Property MTCode As String
            Public Property SyntAcc As String
            Public Property Qty As Decimal
            Public Property Trans As Short
            Public Property DbCr As Boolean
            Public Property DocNum As String
            Public Property OpCode As String

        End Class

        ''' <summary>
        ''' Light lot or movement record used for balance replays and overhead splits.
        ''' </summary>
        Private Class PartyRowShort
            ''' <summary>
            ''' Each user fills its own subset. Expense sets key, row, date, quantity and account;
            ''' OverheadExpense sets quantity, storage and account; the delete checks set date, key,
            ''' quantity and account.
            ''' </summary>
            Public Property PartyBase As Guid
            Public Property PartyRow As Integer
            Public Property DocDate As Date
            Public Property Qty As Decimal
            Public Property Storage As String
            Public Property SyntAcc As String
        End Class

    End Class
End Namespace
