' Implements a customer return of goods as a document class: it loads and stores its rows in
' MTRETFROMCUSTLIST, validates them, posts stock and sum movements through MTEngine, and builds
' system ledger entries and an exchange record. Material rows are tied to stock parties. With a
' base document (BaseISN), the returned quantity goes back onto the parties that document shipped,
' trimmed per row by AdjustQuantities with the help of MTAndQtyList; without one, each row creates
' or updates its own party at the row's cost. SaveDocument calls InnerSave before it rewrites the
' rows, so the party links InnerSave sets are the ones that get stored. Posting and entry
' generation both put rounding remainders on one row, so row amounts add up to document-level VAT
' and converted totals.
Imports System.Data.SqlClient

Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Exchange
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Core
Imports QuataVik.Core.Exchange

''' <summary>
''' Rows in MTList reuse MTInvoiceRetail.MTInvoiceSpecificationRow. A row whose ItemType equals
''' InvoiceRowType.Materials is a stock item; rows of any other type take the inventory-number and
''' service paths in loading and posting.
''' </summary>
Public Class MTReturnFromCustomer : Inherits MTInvoiceGE

    ''' <summary>
    ''' List of MT & Qty, which are alredy returned by other documents
    ''' Stores ID of MT and QTY returned
    ''' </summary>
    Private MTAndQtyList As New Dictionary(Of Integer, Decimal)

    ''' <summary>
    ''' Creates an empty, unsaved return by delegating with Guid.Empty, which skips the load step
    ''' but still refreshes the caches.
    ''' </summary>
    Public Sub New(ByVal BOS As BusinessObjectsServer)
        Me.New(BOS, Guid.Empty)
    End Sub

    Public Sub New(ByVal BOS As BusinessObjectsServer, ByVal ISN As Guid)
        MyBase.New(BOS)
        ' ShippingType is assigned for new and loaded documents alike, before Load runs.
        Me.ShippingType = 5

        If ISN <> Guid.Empty Then Load(ISN)

        ' Caches are reloaded after loading. When CheckDBCacheRelevance returns False, the
        ' accounts cache is also refreshed if needed, because ValidateDocument and
        ' GenerateSystemEntries read account flags from it.
        ReloadCaches()
        If Not CheckDBCacheRelevance() Then
            BOS.Cache.Accounts.ReloadIfNecessary()
        End If
    End Sub

    ''' <summary>
    ''' Copies this return into a new document. Material rows copied by CopyDoc are repointed to the
    ''' clone's own ISN and row ID, so they no longer refer to the source document's parties.
    ''' Non-material rows keep their copied party fields.
    ''' </summary>
    Friend Overrides Function Clone() As Document
        Dim ClonedDoc As New MTReturnFromCustomer(BOS)

        CopyDoc(ClonedDoc)
        ' BaseISN is set on the clone here, so the clone follows the same base-document validation
        ' and posting paths as the source.
        ClonedDoc.BaseISN = BaseISN
        For Each ClonedDocSpecRow As MTInvoiceRetail.MTInvoiceSpecificationRow In ClonedDoc.MTList
            If ClonedDocSpecRow.ItemType = CStr(InvoiceRowType.Materials) Then
                ClonedDocSpecRow.PartyBase = ClonedDoc.ISN
                ClonedDocSpecRow.PartyRow = ClonedDocSpecRow.RowID
            End If
        Next

        Clone = ClonedDoc
    End Function

#Region "Overrides"

    ''' <summary>
    ''' Reads the stored rows into MTList in fROWNUM order and fills material or inventory-number
    ''' details per row. It returns at once when MTList already holds rows, so a repeated call never
    ''' duplicates rows or overwrites edited ones.
    ''' </summary>
    Protected Overrides Sub InnerLoad(ByVal mISN As Guid)
        If MTList.Count <> 0 Then Exit Sub

        Using acc As New SqlCommand

            With acc
                .Connection = BOS.Connection
                ' The MT expression joins materials to their quantity unit, putting the unit's
                ' fraction flag next to the material's code, VAT flag and captions.
                .CommandText = " WITH         MT (fMTID, fMTCODE, fVAT, fFRACTION, fCAPTION, fFULLCAPTION)" & _
                              "  AS (SELECT fMTID, fMTCODE, fVAT, fFRACTION, MATERIALS.fCAPTION, MATERIALS.fFULLCAPTION" & _
                              "      FROM MATERIALS" & _
                              "        INNER JOIN QNTUNIT" & _
                              "                ON (fCODE = fUNIT)" & _
                              "     ) "

                ' fITEMID is joined to both the material and the inventory-number tables, so the
                ' CASE expressions keep only the code and captions of the table that matches the
                ' row's item type; any other type gets empty strings. IsNull keeps these joined
                ' columns free of DBNull, so the typed Get calls below do not fail when a
                ' catalogue record is missing.
                .CommandText &= " SELECT   LIST.fITEMTYPE, LIST.fITEMID, LIST.fITEMNAME, LIST.fUNITBRIEF" & _
                                " , LIST.fSTORAGE, LIST.fQUANTITY, LIST.fINITPRICE, LIST.fDISCOUNT, LIST.fPRICE" & _
                                " , LIST.fSUMMA, LIST.fVAT, LIST.fCOSTPRICE, LIST.fCOSTSUMMA" & _
                                " , LIST.fVATSUMMA, LIST.fACCCOST, LIST.fACCEXPENSE, LIST.fACCINCOME" & _
                                " , LIST.fROWID, LIST.fROWNUM, LIST.fPARTYBASE, LIST.fPARTYROW" & _
                                " , IsNull(MT.fFRACTION, 0) AS fMTUNITFRACTION" & _
                                " , IsNull(MT.fVAT, 0) AS fMTVAT" & _
                                " , fMTCODE     = (CASE WHEN fITEMTYPE = @MaterialType" & _
                                "                        THEN IsNull(MT.fMTCODE, '') ELSE ''" & _
                                "                  END)" & _
                                " , fINVNUMCODE = (CASE WHEN fITEMTYPE = @InvNumType" & _
                                "                       THEN IsNull(INVNUM.fINVNUMCODE, '') ELSE ''" & _
                                "                  END)" & _
                                " , fMTCAPTION   = (CASE WHEN fITEMTYPE = @MaterialType" & _
                                "                         THEN IsNull(MT.fCAPTION, '') ELSE ''" & _
                                "                   END)" & _
                                " , fMTFULLCAPTION   = (CASE WHEN fITEMTYPE = @MaterialType" & _
                                "                         THEN IsNull(MT.fFULLCAPTION, '') ELSE ''" & _
                                "                   END)" & _
                                " , fINVNCAPTION = (CASE WHEN fITEMTYPE = @InvNumType" & _
                                "                       THEN IsNull(INVNUM.fCAPTION, '') ELSE ''" & _
                                "                  END)" & _
                                " , fINVNFULLCAPTION = (CASE WHEN fITEMTYPE = @InvNumType" & _
                                "                       THEN IsNull(INVNUM.fFULLCAPTION, '') ELSE ''" & _
                                "                  END) "
                .CommandText &= " FROM MTRETFROMCUSTLIST AS LIST" & _
                                "    LEFT OUTER JOIN MT" & _
                                "                 ON (LIST.fITEMID = MT.fMTID) "
                .CommandText &= "   LEFT OUTER JOIN FAINVNUM AS INVNUM" & _
                                "                 ON (LIST.fITEMID = INVNUM.fINVNUMID) " & _
                                " WHERE fISN = @ISN " & _
                                " ORDER BY fROWNUM "

                With .Parameters
                    ' The item-type codes are passed as one-character parameters built from the
                    ' InvoiceRowType values, in the same form the rows store fITEMTYPE.
                    .Add("@ISN", SqlDbType.UniqueIdentifier).Value = mISN

                    .Add("@MaterialType", SqlDbType.Char, 1).Value = CStr(InvoiceRowType.Materials)
                    .Add("@InvNumType", SqlDbType.Char, 1).Value = CStr(InvoiceRowType.FixedAssets)
                End With

                ' The Using blocks dispose the reader and the command even when a typed Get call
                ' throws on an unexpected NULL in an unprotected column.
                Using dr As SqlDataReader = .ExecuteReader

                    With dr
                        ' Column ordinals are resolved once, before the read loop. A renamed or
                        ' removed column fails here through GetOrdinal, before any row is added.
                        Dim fITEMTYPE_Column As Integer = .GetOrdinal("fITEMTYPE")
                        Dim fITEMID_Column As Integer = .GetOrdinal("fITEMID")
                        Dim fITEMNAME_Column As Integer = .GetOrdinal("fITEMNAME")
                        Dim fUNITBRIEF_Column As Integer = .GetOrdinal("fUNITBRIEF")

                        Dim fSTORAGE_Column As Integer = .GetOrdinal("fSTORAGE")
                        Dim fQUANTITY_Column As Integer = .GetOrdinal("fQUANTITY")
                        Dim fINITPRICE_Column As Integer = .GetOrdinal("fINITPRICE")
                        Dim fDISCOUNT_Column As Integer = .GetOrdinal("fDISCOUNT")

                        Dim fPRICE_Column As Integer = .GetOrdinal("fPRICE")
                        Dim fSUMMA_Column As Integer = .GetOrdinal("fSUMMA")
                        Dim fVAT_Column As Integer = .GetOrdinal("fVAT")
                        Dim fCOSTPRICE_Column As Integer = .GetOrdinal("fCOSTPRICE")

                        Dim fCOSTSUMMA_Column As Integer = .GetOrdinal("fCOSTSUMMA")
                        Dim fVATSUMMA_Column As Integer = .GetOrdinal("fVATSUMMA")
                        Dim fACCCOST_Column As Integer = .GetOrdinal("fACCCOST")
                        Dim fACCINCOME_Column As Integer = .GetOrdinal("fACCINCOME")

                        Dim fACCEXPENSE_Column As Integer = .GetOrdinal("fACCEXPENSE")
                        Dim fROWID_Column As Integer = .GetOrdinal("fROWID")
                        Dim fROWNUM_Column As Integer = .GetOrdinal("fROWNUM")
                        Dim fPARTYBASE_Column As Integer = .GetOrdinal("fPARTYBASE")

                        Dim fPARTYROW_Column As Integer = .GetOrdinal("fPARTYROW")
                        Dim fMTCODE_Column As Integer = .GetOrdinal("fMTCODE")
                        Dim fMTCAPTION_Column As Integer = .GetOrdinal("fMTCAPTION")
                        Dim fMTFULLCAPTION_Column As Integer = .GetOrdinal("fMTFULLCAPTION")
                        Dim fMTUNITFRACTION_Column As Integer = .GetOrdinal("fMTUNITFRACTION")

                        Dim fMTVAT_Column As Integer = .GetOrdinal("fMTVAT")
                        Dim fINVNUMCODE_Column As Integer = .GetOrdinal("fINVNUMCODE")
                        Dim fINVNCAPTION_Column As Integer = .GetOrdinal("fINVNCAPTION")
                        Dim fINVNFULLCAPTION_Column As Integer = .GetOrdinal("fINVNFULLCAPTION")

                        While .Read
                            ' Each new row is bound to this document through its constructor
                            ' argument.
                            Dim newMTInvoiceSpecRow As New MTInvoiceRetail.MTInvoiceSpecificationRow(Me)

                            newMTInvoiceSpecRow.ItemType = .GetString(fITEMTYPE_Column)
                            newMTInvoiceSpecRow.ItemID = .GetInt32(fITEMID_Column)
                            newMTInvoiceSpecRow.ItemName = .GetString(fITEMNAME_Column)
                            newMTInvoiceSpecRow.UnitBrief = .GetString(fUNITBRIEF_Column)

                            newMTInvoiceSpecRow.Storage = .GetString(fSTORAGE_Column)
                            newMTInvoiceSpecRow.Quantity = .GetDecimal(fQUANTITY_Column)
                            newMTInvoiceSpecRow.InitPrice = .GetDecimal(fINITPRICE_Column)
                            newMTInvoiceSpecRow.Discount = .GetDecimal(fDISCOUNT_Column)

                            newMTInvoiceSpecRow.Price = .GetDecimal(fPRICE_Column)
                            newMTInvoiceSpecRow.Summa = .GetDecimal(fSUMMA_Column)
                            newMTInvoiceSpecRow.VAT = .GetBoolean(fVAT_Column)
                            newMTInvoiceSpecRow.CostPrice = .GetDecimal(fCOSTPRICE_Column)

                            newMTInvoiceSpecRow.CostSumma = .GetDecimal(fCOSTSUMMA_Column)
                            newMTInvoiceSpecRow.VATSumma = .GetDecimal(fVATSUMMA_Column)
                            newMTInvoiceSpecRow.CostSyntAcc = .GetString(fACCCOST_Column)
                            newMTInvoiceSpecRow.IncomeSyntAcc = .GetString(fACCINCOME_Column)

                            newMTInvoiceSpecRow.ExpenseSyntAcc = .GetString(fACCEXPENSE_Column)
                            newMTInvoiceSpecRow.RowID = .GetInt32(fROWID_Column)
                            newMTInvoiceSpecRow.RowNum = .GetInt16(fROWNUM_Column)
                            newMTInvoiceSpecRow.PartyBase = .GetGuid(fPARTYBASE_Column)

                            newMTInvoiceSpecRow.PartyRow = .GetInt32(fPARTYROW_Column)
                            ' Material rows take their code, ID, captions, fraction flag and VAT
                            ' flag from the material columns. ItemCode mirrors MTCode, and
                            ' PrepareToExport exports that field.
                            If newMTInvoiceSpecRow.ItemType = CStr(InvoiceRowType.Materials) Then
                                newMTInvoiceSpecRow.MTCode = .GetString(fMTCODE_Column)
                                newMTInvoiceSpecRow.ItemCode = newMTInvoiceSpecRow.MTCode
                                newMTInvoiceSpecRow.MTID = newMTInvoiceSpecRow.ItemID
                                newMTInvoiceSpecRow.ShortName = .GetString(fMTCAPTION_Column)
                                newMTInvoiceSpecRow.FullName = .GetString(fMTFULLCAPTION_Column)
                                newMTInvoiceSpecRow.UnitFraction = .GetBoolean(fMTUNITFRACTION_Column)
                                newMTInvoiceSpecRow.MTVAT = .GetBoolean(fMTVAT_Column)
                            Else
                                newMTInvoiceSpecRow.InvNumCode = .GetString(fINVNUMCODE_Column)
                                newMTInvoiceSpecRow.ItemCode = newMTInvoiceSpecRow.InvNumCode
                                newMTInvoiceSpecRow.InvNumID = newMTInvoiceSpecRow.ItemID
                                newMTInvoiceSpecRow.UnitFraction = False
                                newMTInvoiceSpecRow.ShortName = .GetString(fINVNCAPTION_Column)
                                newMTInvoiceSpecRow.FullName = .GetString(fINVNFULLCAPTION_Column)
                            End If
                            ' Rows are appended in fROWNUM order, so a row's position in MTList
                            ' matches the numbering SaveDocument regenerates from zero.
                            MTList.Add(newMTInvoiceSpecRow)
                        End While
                    End With
                End Using
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Runs the base checks first, then throws ASException on the first rule broken. Cost accounts
    ''' are checked on every row. With a base document, the base's existence, state and dates are
    ''' checked and returned quantities are verified. Without one, cost fields are checked by row
    ''' type unless the document is being saved as a draft.
    ''' </summary>
    Protected Overrides Sub ValidateDocument(ByVal sr As StoreRequest)
        MyBase.ValidateDocument(sr)

        Dim acc As AccountsCacheRow

        For Each DocSpecRow As MTInvoiceRetail.MTInvoiceSpecificationRow In MTList
            ' A cost account with any non-whitespace text must resolve in the accounts cache and
            ' must be a leaf account; the code is trimmed only for the message.
            If Not String.IsNullOrWhiteSpace(DocSpecRow.CostSyntAcc) Then
                acc = BOS.Cache.Accounts.GetAccountByCode(DocSpecRow.CostSyntAcc, False)

                If acc Is Nothing Then
                    Throw New ASException(String.Format(AccNotExist, DocSpecRow.CostSyntAcc.Trim), NameOf(MTList))
                End If

                If Not acc.Leaf Then
                    Throw New ASException(String.Format(ErrEntEnAccIsAccumulate, DocSpecRow.CostSyntAcc.Trim), NameOf(MTList))
                End If
            Else
                ' An empty cost account is allowed on a material row only when a base document
                ' exists. In that case InnerSave posts to each base party's own account
                ' (mtp.SyntAcc), not to the row's account.
                If BaseISN = Guid.Empty AndAlso DocSpecRow.ItemType = CStr(InvoiceRowType.Materials) Then
                    Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, CostSyntAcc), NameOf(MTList))
                End If
            End If
        Next

        ' The base document must exist, must not be deleted and must not be dated after this
        ' return. On the same date, a stored return must not precede the base in order number. A
        ' draft base is accepted only while this return is itself saved as a draft.
        If BaseISN <> Guid.Empty Then
            Dim BaseDoc As Document

            ' The base is loaded again on every validation; it is not kept on the object.
            BaseDoc = BOS.CS.LoadDocument(BaseISN, False)
            If BaseDoc Is Nothing Then Throw New ASException(Core.Resources.BaseDocNotExist)
            If BaseDoc.DocDate > DocDate Then Throw New ASException(Core.Resources.BaseDocDateValidate)
            If BaseDoc.DocDate = DocDate AndAlso
                       BaseDoc.DocOrderNum > DocOrderNum AndAlso
                       StoredInDb Then Throw New ASException(BaseDocTimeValidate)
            If BaseDoc.IsDeleted Then Throw New ASException(Core.Resources.ErrBaseDocDeletedState)
            If Not sr.MakeDraft AndAlso BaseDoc.IsDraft Then Throw New ASException(ErrBaseDocDraftState)

            ' Returned quantities are checked for a new document and for every non-draft save. The
            ' check is skipped only when a stored return is saved again as a draft, where
            ' SaveDocument posts no stock.
            If Not StoredInDb OrElse Not sr.MakeDraft Then
                CheckReturnsAndBaseQuantities()

            End If
        Else
            ' Without a base, party cost comes from the row itself (see InnerSave). A final save
            ' therefore needs a positive cost price or cost sum on each material row, and a
            ' non-material row must carry no positive cost price, cost sum or VAT sum.
            If Not sr.MakeDraft Then
                For Each DocSpecRow As MTInvoiceRetail.MTInvoiceSpecificationRow In MTList
                    If DocSpecRow.ItemType = CStr(InvoiceRowType.Materials) Then
                        ' The check fails only when both values are zero or negative; for example,
                        ' CostPrice 0 with CostSumma 10 passes.
                        If DocSpecRow.CostPrice <= 0D AndAlso DocSpecRow.CostSumma <= 0D Then Throw New ASException(ErrCostPriceForMTMustBeGtZero)
                    Else
                        If DocSpecRow.CostPrice > 0D OrElse DocSpecRow.CostSumma > 0D OrElse DocSpecRow.VATSumma > 0D Then Throw New ASException(ErrCostPriceForFAMustBeGtZero)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Persists the document in an order that matters. First it removes posted stock when a posted
    ''' document becomes a draft, then it posts stock on final saves, and finally it rewrites the
    ''' row table. The rows are written after InnerSave because InnerSave changes PartyBase and
    ''' PartyRow on them.
    ''' </summary>
    Protected Overrides Sub SaveDocument(ByVal sr As StoreRequest)
        ' Saving a stored, posted document as a draft removes its stock transactions. A draft save
        ' never reaches InnerSave, so the stock effect stays removed until the next final save.
        If sr.MakeDraft AndAlso Not IsDraftOrDeleted AndAlso StoredInDb Then
            MTEngine.DeleteTrans(True)
        End If

        ' A final save of a draft or deleted document passes True, so InnerSave posts in full even
        ' though the document is already stored. A final save of a stored, posted document passes
        ' False and only refreshes customer links; a new document is posted in full either way.
        If Not sr.MakeDraft AndAlso IsDraftOrDeleted Then
            InnerSave(True)
        ElseIf Not sr.MakeDraft Then
            InnerSave(False)
        End If

        ' Rows are rewritten only for new, draft or deleted documents; a stored, posted document
        ' keeps its row table. RowNum restarts at zero and follows MTList order.
        If StateNewOrDraftOrDeleted Then
            Dim RowNum As Short = 0

            For Each MTInvSpecRow As MTInvoiceRetail.MTInvoiceSpecificationRow In MTList
                ' One stored-procedure call is made per row, each with its own command object.
                Using acc As New SqlCommand
                    With acc
                        .Connection = BOS.Connection
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "asp_addMTRetFromCustList"

                        With .Parameters
                            .Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                            .Add("@RowNum", SqlDbType.SmallInt).Value = RowNum
                            .Add("@ItemType", SqlDbType.Char, 1).Value = MTInvSpecRow.ItemType
                            .Add("@ItemID", SqlDbType.Int).Value = MTInvSpecRow.ItemID

                            .Add("@ItemName", SqlDbType.NVarChar, 255).Value = MTInvSpecRow.ItemName
                            .Add("@UnitBrief", SqlDbType.NChar, 6).Value = MTInvSpecRow.UnitBrief
                            .Add("@Storage", SqlDbType.NChar, 3).Value = MTInvSpecRow.Storage
                            .Add("@Quantity", SqlDbType.Money).Value = MTInvSpecRow.Quantity

                            .Add("@InitPrice", SqlDbType.Money).Value = MTInvSpecRow.InitPrice
                            .Add("@Discount", SqlDbType.SmallMoney).Value = MTInvSpecRow.Discount
                            .Add("@Price", SqlDbType.Money).Value = MTInvSpecRow.Price
                            .Add("@Summa", SqlDbType.Money).Value = MTInvSpecRow.Summa

                            .Add("@VAT", SqlDbType.Bit).Value = MTInvSpecRow.VAT
                            .Add("@CostPrice", SqlDbType.Money).Value = MTInvSpecRow.CostPrice
                            .Add("@CostSumma", SqlDbType.Money).Value = MTInvSpecRow.CostSumma
                            .Add("@VATSumma", SqlDbType.Money).Value = MTInvSpecRow.VATSumma

                            ' Null account codes are sent as empty strings, so the NVarChar
                            ' parameters never receive Nothing.
                            .Add("@AccCost", SqlDbType.NVarChar, 12).Value = If(MTInvSpecRow.CostSyntAcc Is Nothing, "", MTInvSpecRow.CostSyntAcc)
                            .Add("@AccExpense", SqlDbType.NVarChar, 12).Value = If(MTInvSpecRow.ExpenseSyntAcc Is Nothing, "", MTInvSpecRow.ExpenseSyntAcc)
                            .Add("@AccIncome", SqlDbType.NVarChar, 12).Value = If(MTInvSpecRow.IncomeSyntAcc Is Nothing, "", MTInvSpecRow.IncomeSyntAcc)
                            .Add("@RowID", SqlDbType.Int).Value = MTInvSpecRow.RowID
                            .Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = MTInvSpecRow.PartyBase
                            .Add("@PartyRow", SqlDbType.Int).Value = MTInvSpecRow.PartyRow
                        End With

                        ' The new number is stored on the row before ExecuteNonQuery, so a failing
                        ' call still leaves that number in memory.
                        MTInvSpecRow.RowNum = RowNum
                        .ExecuteNonQuery()

                        ' Adding 1S keeps the counter a Short, matching the SmallInt parameter.
                        RowNum = RowNum + 1S
                    End With
                End Using
            Next
        End If
    End Sub


    ''' <summary>
    ''' Posts this return's stock and sum movements through MTEngine. The flag is True when a draft
    ''' or deleted document is finalized, and it forces full posting for an already stored document;
    ''' a new document is always posted in full. A stored document saved without the flag only gets
    ''' the customer refreshed on its existing postings. With a base, stock returns onto the base's
    ''' parties; without one, each material row creates or updates its own party at the row's cost.
    ''' </summary>
    Private Sub InnerSave(Optional IsNotMakeDraftFromDraftMode As Boolean = False)
        Dim idx As Integer = 0
        Dim TotalVATSumm As Decimal = 0.0

        ' An empty row list posts nothing, not even the customer refresh.
        If MTList.Count = 0 Then Exit Sub


        Dim CustomerID As Integer
        Dim BuyerPartner As Partner = Nothing

        ' The buyer code is resolved once to a partner ID, which every posting and refresh below
        ' uses.
        CustomerID = modDocs.GetPartnerIDFromPartnerCode(BOS, BuyerCode, BuyerPartner)


        If Not StoredInDb OrElse IsNotMakeDraftFromDraftMode Then

            If BaseISN <> Guid.Empty Then
                Dim l As Integer
                Dim c, j, k As Decimal
                Dim DocSpecRow As MTInvoiceRetail.MTInvoiceSpecificationRow

                ' The dictionary is replaced at the start of each base posting, so quantities
                ' AdjustQuantities recorded in a previous save never carry over.
                MTAndQtyList = New Dictionary(Of Integer, Decimal)

                ' l marks the last row with VAT. It stays 0 when the VAT type carries no VAT or no
                ' row has VAT; row 0 then receives the VAT correction below.
                If VATType = CostWithVAT OrElse VATType = CostWithInVAT Then
                    For idx = MTList.Count - 1 To 0 Step -1
                        If MTList(idx).VAT Then
                            l = idx
                            Exit For
                        End If
                    Next
                End If

                ' Փաստաթղթի տողերի ցիկլ
                For idx = 0 To MTList.Count - 1
                    ' Summa1 starts as the row sum and becomes the net sum. With CostWithInVAT the
                    ' VAT is inside Summa and is subtracted; with CostWithVAT the VAT is computed
                    ' but Summa1 is kept. k holds the net in document currency, j the net in
                    ' national currency, and c the VAT, converted to national currency when
                    ' needed.
                    DocSpecRow = MTList(idx)
                    DocSpecRow.Summa1 = DocSpecRow.Summa

                    If DocSpecRow.VAT AndAlso (VATType = CostWithInVAT OrElse VATType = CostWithVAT) Then
                        c = BOS.CS.CalcVATAmountByType(DocSpecRow.Summa, VATType, 2)
                        If VATType = CostWithInVAT Then DocSpecRow.Summa1 -= c
                    Else
                        c = 0D
                    End If

                    k = DocSpecRow.Summa1

                    If CurrCode = BOS.NCC Then
                        j = DocSpecRow.Summa1
                    Else
                        ' A foreign-currency sum converts as amount × rate ÷ base, rounded to two
                        ' places; for example, 100.00 at rate 3 and base 1 gives 300.00.
                        j = (DocSpecRow.Summa1 * CurrExChngRate / CurrExChngBase).RoundAs(2)
                        c = (c * CurrExChngRate / CurrExChngBase).RoundAs(2)
                    End If

                    TotalVATSumm += c

                    ' On row l, the VAT gets the difference between the document's national VAT
                    ' and the running total, so the posted row VATs add up to SummVAT. For
                    ' example, row VATs of 33.33, 33.33 and 33.33 against SummVAT 100.00 give the
                    ' last row 33.34. TotalVATSumm is not increased by this correction.
                    If idx = l Then
                        If CurrCode = BOS.NCC Then
                            c += SummVAT - TotalVATSumm
                        Else
                            c += (SummVAT * CurrExChngRate / CurrExChngBase).RoundAs(2) - TotalVATSumm
                        End If
                    End If


                    ' Storage parameters are checked before a material row is posted.
                    If DocSpecRow.ItemType = CStr(InvoiceRowType.Materials) Then
                        MTEngine.CheckParamValues(DocSpecRow.Storage, "")

                        ' The base's parties for this material are fetched fresh for each row.
                        ' AdjustQuantities must therefore first drop what earlier rows of the same
                        ' material already took.
                        Dim lstMtStorageParties As List(Of CommonServices.MTExpDocSpecListRow) = BOS.CS.RestoreMTExpDocSpecListForOneMT(BaseISN, DocSpecRow.ItemID)

                        ' The stored row is linked to this document and its own row ID, while the
                        ' stock itself goes back to the base parties below.
                        DocSpecRow.PartyBase = ISN
                        DocSpecRow.PartyRow = DocSpecRow.RowID


                        ' The Rest values start at the row totals and lose each non-last party's
                        ' share. The last party takes the remainder, so the shares add up exactly
                        ' to the row totals.
                        Dim RestSumma As Decimal = k
                        Dim RestCostSumm As Decimal = j
                        Dim RestCostVATSumm As Decimal = c
                        Dim ll As Decimal
                        Dim mm As Decimal
                        Dim nn As Decimal
                        AdjustQuantities(lstMtStorageParties, DocSpecRow.Quantity, DocSpecRow.ItemID)

                        For Each mtp As CommonServices.MTExpDocSpecListRow In lstMtStorageParties

                            ' A party's share is sum × party quantity ÷ row quantity, rounded. For
                            ' example, k = 100.00 with row quantity 3 and parties of 1 and 2 gives
                            ' 33.33, then the remainder 66.67. With more than one party, a zero
                            ' row quantity throws DivideByZeroException here.
                            If mtp Is lstMtStorageParties(lstMtStorageParties.Count - 1) Then
                                ll = RestSumma.RoundAs(2)
                                mm = RestCostSumm.RoundAs(2)
                                nn = RestCostVATSumm.RoundAs(2)
                            Else
                                ll = (k * mtp.Qty / DocSpecRow.Quantity).RoundAs(2)
                                mm = (j * mtp.Qty / DocSpecRow.Quantity).RoundAs(2)
                                nn = (c * mtp.Qty / DocSpecRow.Quantity).RoundAs(2)
                                RestSumma -= ll
                                RestCostSumm -= mm
                                RestCostVATSumm -= nn
                            End If

                            ' Stock re-enters the storage on the base party, with that party's
                            ' cost account and cost sums. ReturnOfSaleMaterial then receives the
                            ' same party with negated quantity and shares. An empty party list
                            ' posts nothing for the row.
                            MTEngine.Income(DocSpecRow.Storage, mtp.PartyBase, mtp.PartyRow, mtp.SyntAcc, CurrCode, DocSpecRow.ItemID, mtp.Qty, mtp.CostSumm, mtp.CostVATSumm, mtp.CostSumm, DocSpecRow.RowID, CustomerID, "", OpMTHI_Return, mm, nn, ll, True)
                            MTEngine.ReturnOfSaleMaterial(mtp.PartyBase, mtp.PartyRow, DocSpecRow.Storage, DocSpecRow.ItemID, DocSpecRow.ExpenseMethod, -mtp.Qty, -mm, -nn, -mtp.CostSumm, -mtp.CostVATSumm, CurrCode, -ll, DocSpecRow.RowID, False)


                        Next
                    Else
                        ' Non-material rows have no party: PartyBase is cleared and PartyRow set
                        ' to -1, then the return is posted with negated quantity and sums.
                        DocSpecRow.PartyBase = Guid.Empty
                        DocSpecRow.PartyRow = -1

                        MTEngine.ReturnOfSaleInvNumOrService(DocSpecRow.ItemType, DocSpecRow.ItemID, DocSpecRow.RowID, -DocSpecRow.Quantity, -j, -c, CurrCode, -DocSpecRow.Summa1)
                    End If
                Next
            Else
                ' Without a base, one backward scan finds LastMTIdx (the last material row) and
                ' LastVatIdx (the last VAT row). NewParty stays True until the last material row
                ' is found. IsVAT_Base stays True until the last VAT row is found, and starts
                ' False when the VAT type carries no VAT. The scan stops once both are settled,
                ' and either index stays 0 if nothing matches.
                Dim LastVatIdx As Integer = 0
                Dim LastMTIdx As Integer = 0


                Dim RestCostSumm As Decimal = 0.0
                Dim RestCostVATSumm As Decimal = 0.0
                Dim RestCostSummCurr As Decimal = 0.0
                Dim RestCostVATSummCurr As Decimal = 0.0
                Dim l As Decimal
                Dim DocSpecRow As MTInvoiceRetail.MTInvoiceSpecificationRow
                Dim j, k, i, j1, j2, j3, j4 As Decimal

                Dim NewParty As Boolean = True
                Dim IsVAT_Base As Boolean = (VATType = CostWithVAT OrElse VATType = CostWithInVAT)

                For idx = MTList.Count - 1 To 0 Step -1
                    If NewParty AndAlso MTList(idx).ItemType = CStr(InvoiceRowType.Materials) Then
                        LastMTIdx = idx
                        NewParty = False
                    End If

                    If IsVAT_Base AndAlso MTList(idx).VAT Then
                        LastVatIdx = idx
                        IsVAT_Base = False
                    End If

                    If Not (NewParty OrElse IsVAT_Base) Then
                        Exit For
                    End If
                Next

                ' Փաստաթղթի տողերի ցիկլ
                For idx = 0 To MTList.Count - 1
                    ' This uses the same net and VAT computation as the base branch, with k
                    ' holding the VAT and l the national net. LastVatIdx receives the rounding
                    ' correction.
                    DocSpecRow = MTList(idx)
                    DocSpecRow.Summa1 = DocSpecRow.Summa

                    If DocSpecRow.VAT AndAlso (VATType = CostWithInVAT OrElse VATType = CostWithVAT) Then
                        k = BOS.CS.CalcVATAmountByType(DocSpecRow.Summa, VATType, 2)
                        If VATType = CostWithInVAT Then DocSpecRow.Summa1 -= k
                    Else
                        k = 0D
                    End If

                    If CurrCode = BOS.NCC Then
                        l = DocSpecRow.Summa1
                    Else
                        l = (DocSpecRow.Summa1 * CurrExChngRate / CurrExChngBase).RoundAs(2)
                        k = (k * CurrExChngRate / CurrExChngBase).RoundAs(2)
                    End If

                    TotalVATSumm += k

                    If idx = LastVatIdx Then
                        If CurrCode = BOS.NCC Then
                            k += SummVAT - TotalVATSumm
                        Else
                            k += (SummVAT * CurrExChngRate / CurrExChngBase).RoundAs(2) - TotalVATSumm
                        End If
                    End If

                    If DocSpecRow.ItemType = CStr(InvoiceRowType.Materials) Then
                        MTEngine.CheckParamValues(DocSpecRow.Storage, "")

                        ' A row without a party gets a new one keyed by this document and row. A
                        ' row that already names another document's party keeps that party.
                        If DocSpecRow.PartyBase = Guid.Empty Then
                            DocSpecRow.PartyBase = ISN
                            DocSpecRow.PartyRow = DocSpecRow.RowID
                        End If

                        ' i is the unit cost including VAT: CostPrice + VATSumma ÷ Quantity,
                        ' rounded to two places. For example, 10.00 + 6.00 ÷ 4 gives 11.50. A zero
                        ' quantity throws DivideByZeroException.
                        i = DocSpecRow.CostPrice + (DocSpecRow.VATSumma / DocSpecRow.Quantity).RoundAs(2)
                        j4 = DocSpecRow.CostSumma

                        ' In national currency the cost values pass through unchanged. Otherwise
                        ' the cost sum is converted to two places and the unit prices and VAT to
                        ' four, and running totals are kept so the last material row can absorb
                        ' the rounding difference.
                        If CurrCode = BOS.NCC Then
                            j1 = j4
                            j = DocSpecRow.CostPrice
                            j2 = i
                            j3 = DocSpecRow.VATSumma
                        Else
                            j1 = (j4 * CurrExChngRate / CurrExChngBase).RoundAs(2)
                            j = (DocSpecRow.CostPrice * CurrExChngRate / CurrExChngBase).RoundAs(4)
                            j2 = (i * CurrExChngRate / CurrExChngBase).RoundAs(4)
                            j3 = (DocSpecRow.VATSumma * CurrExChngRate / CurrExChngBase).RoundAs(4)

                            RestCostSummCurr += j1
                            RestCostSumm += j4
                            RestCostVATSumm += DocSpecRow.VATSumma
                            RestCostVATSummCurr += j3

                            ' On LastMTIdx, the converted cost and VAT are corrected by the
                            ' difference between converting the totals and summing the converted
                            ' rows. i is reused for the converted total only after j2 has taken
                            ' its value. For example, three costs of 1.00 at rate 1 and base 3
                            ' convert to 0.33 each, and the total converts to 1.00, so the last
                            ' row gets 0.34.
                            If idx = LastMTIdx Then
                                i = (RestCostSumm * CurrExChngRate / CurrExChngBase).RoundAs(2)
                                j1 += i - RestCostSummCurr
                                j3 += (RestCostVATSumm * CurrExChngRate / CurrExChngBase).RoundAs(2) - RestCostVATSummCurr
                            End If
                        End If

                        ' A row on another document's party updates that party's unit cost, but
                        ' only when the material is found in the cache and does not use the
                        ' average expense method. The third argument is True when the unit cost
                        ' with VAT differs from the unit cost without it.
                        If DocSpecRow.PartyBase <> ISN Then
                            Dim MTCacheRow As MaterialsCacheRow

                            MTCacheRow = BOS.Cache.Materials.GetMaterialByID(DocSpecRow.MTID, True)
                            If MTCacheRow IsNot Nothing Then
                                If MTCacheRow.ExpenseMethod <> MTExpMethodAverage Then
                                    MTEngine.UpdateMTPartyCost(j, j, j <> j2, DocSpecRow.PartyBase, DocSpecRow.PartyRow)
                                End If
                            End If
                        Else
                            ' A row that owns its party creates it here with the document date,
                            ' the customer and the unit cost.
                            MTEngine.CreateParty(DocSpecRow.ItemID, DocDate, CustomerID, j, j, j <> j2, DocSpecRow.PartyBase, DocSpecRow.PartyRow, DocSpecRow.PartyBase, DocSpecRow.PartyRow)
                        End If

                        ' Income is posted on the row's party and cost account with the quantity,
                        ' national cost j1, VAT j3 and cost j4. ReturnOfSaleMaterial then receives
                        ' the negated quantity and sums.
                        MTEngine.Income(DocSpecRow.Storage, DocSpecRow.PartyBase, DocSpecRow.PartyRow, DocSpecRow.CostSyntAcc, CurrCode, DocSpecRow.ItemID, DocSpecRow.Quantity, j1, j3, j4, DocSpecRow.RowID, CustomerID, "", OpMTHI_Return, l, k, DocSpecRow.Summa1, False)
                        MTEngine.ReturnOfSaleMaterial(DocSpecRow.PartyBase, DocSpecRow.PartyRow, DocSpecRow.Storage, DocSpecRow.ItemID, DocSpecRow.ExpenseMethod, -DocSpecRow.Quantity, -l, -k, -j1, -j3, CurrCode, -DocSpecRow.Summa1, DocSpecRow.RowID, True)
                    Else
                        DocSpecRow.PartyBase = Guid.Empty
                        DocSpecRow.PartyRow = -1

                        MTEngine.ReturnOfSaleInvNumOrService(DocSpecRow.ItemType, DocSpecRow.ItemID, DocSpecRow.RowID, -DocSpecRow.Quantity, -l, -k, CurrCode, -DocSpecRow.Summa1)
                    End If
                Next
            End If
        Else
            ' The refresh stops at the first material row whose party belongs to another
            ' document, so then nothing is updated. Parties get the customer only when there is
            ' no base document.
            If StoredInDb Then
                For Each Row As MTInvoiceRetail.MTInvoiceSpecificationRow In MTList
                    If Row.ItemType = CStr(InvoiceRowType.Materials) AndAlso Row.PartyBase <> ISN Then Exit Sub
                Next

                ' Only the customer is refreshed on this path; quantities and sums posted earlier
                ' stay untouched.
                MTEngine.UpdateMTHIRows(CustomerID, "")
                If BaseISN = Guid.Empty Then
                    For Each Row As MTInvoiceRetail.MTInvoiceSpecificationRow In MTList
                        If Row.ItemType = CStr(InvoiceRowType.Materials) Then MTEngine.UpdateParty(CustomerID, Row.RowID)
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes all stored rows of this document, matched by ISN, through a stored procedure.
    ''' </summary>
    Protected Overrides Sub DeleteDocumentList()
        Using acc As New SqlCommand
            With acc
                .Connection = BOS.Connection
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_deleteMTRetFromCustList"

                With .Parameters
                    .Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                End With

                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Trims MTPartiesList, the base's parties for one material in fetched order, to the part this
    ''' row returns, changing the list items in place. Parties already taken by earlier rows of the
    ''' same material, as recorded in MTAndQtyList, are dropped or reduced first. Parties are then
    ''' taken from the front until QTY is covered: the last one is scaled down and any later ones
    ''' are removed. Cost and VAT sums scale with quantity.
    ''' </summary>
    Private Sub AdjustQuantities(ByVal MTPartiesList As List(Of CommonServices.MTExpDocSpecListRow), ByVal QTY As Decimal, ByVal MTID As Integer)
        Dim QtyMayBeReturned As Decimal
        Dim counter As Integer

        ' Worked example with parties A 5, B 5 and C 5. A first row of 7 records 7, keeps A 5,
        ' scales B to 2 and removes C. A second row of 4 for the same material starts from a fresh
        ' list: it removes A, cuts B to 3 because 7 is already used, records 11, then keeps B 3
        ' and scales C to 1.
        If MTAndQtyList.ContainsKey(MTID) Then
            QtyMayBeReturned = MTAndQtyList(MTID)
            For Each MTParty As CommonServices.MTExpDocSpecListRow In MTPartiesList
                If MTParty.Qty <= QtyMayBeReturned Then
                    QtyMayBeReturned -= MTParty.Qty
                    counter += 1
                    If QtyMayBeReturned = 0D Then
                        Exit For
                    End If
                Else
                    ' A party partly used by earlier rows keeps its unused part. Its quantity
                    ' drops by the used amount and its sums by the same proportion; for example,
                    ' cost 50.00 over 5 with 2 used becomes 30.00 over 3.
                    MTParty.CostSumm -= (MTParty.CostSumm / MTParty.Qty * QtyMayBeReturned).RoundAs(2)
                    MTParty.CostVATSumm -= (MTParty.CostVATSumm / MTParty.Qty * QtyMayBeReturned).RoundAs(2)
                    MTParty.Qty -= QtyMayBeReturned
                    Exit For
                End If
            Next
            ' Only the fully used parties before the partly used one are removed from the front.
            MTPartiesList.RemoveRange(0, counter)

            ' The recorded quantity grows by this row's QTY, ready for the next row of the same
            ' material.
            MTAndQtyList(MTID) += QTY
        Else
            MTAndQtyList.Add(MTID, QTY)
        End If

        counter = 0
        ' In the second pass, counter ends at the index of the last party kept. That is either the
        ' party where QTY reached exactly zero or the one scaled down to the remaining QTY;
        ' counter is not incremented on either exit.
        For Each MTParty As CommonServices.MTExpDocSpecListRow In MTPartiesList
            If QTY >= MTParty.Qty Then
                QTY -= MTParty.Qty
                If QTY = 0D Then Exit For
            Else
                ' The last needed party is replaced by its proportional part; for example, cost
                ' 50.00 over 5 with 2 needed becomes 20.00 over 2.
                MTParty.CostSumm = (MTParty.CostSumm / MTParty.Qty * QTY).RoundAs(2)
                MTParty.CostVATSumm = (MTParty.CostVATSumm / MTParty.Qty * QTY).RoundAs(2)
                MTParty.Qty = QTY

                Exit For
            End If
            counter += 1
        Next

        ' Parties after the last kept one are removed. When QTY exceeds all parties, the loop runs
        ' to the end and counter equals the count, so nothing is removed and less than the row
        ' quantity is posted.
        If counter < MTPartiesList.Count - 1 Then
            MTPartiesList.RemoveRange(counter + 1, MTPartiesList.Count - counter - 1)
        End If
    End Sub

#End Region

#Region "GE"

    ''' <summary>
    ''' Builds the exchange representation and returns it as a one-element array. It holds one
    ''' MTReturnFromCustomerGE with the header fields, one Exchange.MTInvoiceSpecificationRow per
    ''' row in MTList order, the draft and deletion state, the system-entry state and the manual
    ''' entries. Party links, row IDs and row numbers are not exported.
    ''' </summary>
    Public Overrides Function PrepareToExport() As ExchangeBase()
        Dim esdRoot As New MTReturnFromCustomerGE

        With esdRoot
            .DocumentNumber = DocNum
            .DocumentDate = DocDate

            .Comment = Comment

            .CurrencyCode = CurrCode
            .CurrencyExchangeRate = CurrExChngRate
            .CurrencyExchangeBase = CurrExChngBase

            .ContractNumber = Contract

            .ContractDate = ContractDate
            .BuyerForeign = BuyerForeign
            .BuyerCode = BuyerCode
            .BuyerSyntAccount = BuyerSyntAcc
            .VATSyntAccount = VATSyntAcc
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2
            .SupplierBusinessAddress = SupplierBusinessAddress
            .SupplierSettlementAccount = SupplierSettlAcc
            .SupplierManagerPost = SupplierMngPost
            .SupplierManagerName = SupplierMngName
            .SupplierChiefAccountantPost = SupplierChiefAccPost
            .SupplierChiefAccountantName = SupplierChiefAccName
            .BuyerName = BuyerName
            .BuyerBusinessAddress = BuyerBusinessAddress
            .BuyerLegalAddress = BuyerLegalAddress
            .BuyerSettlementAccount = BuyerSettlAcc
            .BuyerTaxCode = BuyerTaxCode
            .BuyerManagerPost = BuyerMngPost
            .BuyerManagerName = BuyerMngName
            .BuyerChiefAccountantPost = BuyerChiefAccPost
            .BuyerChiefAccountantName = BuyerChiefAccName
            .VATType = VATType

            .Storage = Storage

            .AmountVAT = SummVAT

            .TotalAmount = Summ

            .DiscountPercent = Discount
            .ShippingAddressStart = ShippingAddressStart
            .ShippingAddressEnd = ShippingAddressEnd
            .TransportType = TransportType
            .DriverForeign = DriverForeign
            .DriverID = DriverID
            .DriverPerson = DriverPerson
            .CarNumber = CarNumber
            .ShippingTrailer = ShippingTrailer
            .ShippingCostsType = ShippingCostsType
            .ShippingCostsSumm = ShippingCostsSumm
            .ShippingStartDate = ShippingStartDate
            .SubmittPerson = SubmittPerson
            .ReceiverPerson = ReceiverPerson
            .WayBillN = WayBillN
            .WayBillID = WayBillID

            .InvoiceN = InvoiceN
            .InvoiceID = InvoiceID
            .RSWayBillState = RSWayBillState
            .RSWayBillStatus = RSWayBillStatus
            .RSInvoiceState = RSInvoiceState
            .RSInvoiceStatus = RSInvoiceStatus

            .Specification = New List(Of Exchange.MTInvoiceSpecificationRow)

            For Each DocSpecRow As MTInvoiceRetail.MTInvoiceSpecificationRow In MTList
                Dim esdSpecRow As New Exchange.MTInvoiceSpecificationRow

                With esdSpecRow
                    .ItemType = DocSpecRow.ItemType

                    .ItemCode = DocSpecRow.ItemCode
                    .ItemName = DocSpecRow.ItemName
                    .Storage = DocSpecRow.Storage
                    .Quantity = DocSpecRow.Quantity
                    .QuantityUnit = DocSpecRow.UnitBrief
                    .InitialPrice = DocSpecRow.InitPrice
                    .Discount = DocSpecRow.Discount
                    .Price = DocSpecRow.Price
                    .Amount = DocSpecRow.Summa
                    .VAT = DocSpecRow.VAT
                    .CostPrice = DocSpecRow.CostPrice
                    .CostAmount = DocSpecRow.CostSumma
                    .VATAmount = DocSpecRow.VATSumma
                    .CostSyntAccount = DocSpecRow.CostSyntAcc
                    .ExpenseSyntAccount = DocSpecRow.ExpenseSyntAcc
                    .IncomeSyntAccount = DocSpecRow.IncomeSyntAcc


                End With

                .Specification.Add(esdSpecRow)
            Next

            ' For a Guid, Nothing means Guid.Empty in Visual Basic, so both tests check the same
            ' thing. An empty base leaves BaseISN unset in the export.
            If BaseISN <> Nothing AndAlso BaseISN <> Guid.Empty Then
                .BaseISN = BaseISN.ToString
            End If
            ' IsDraft is exported as True for deleted documents too, alongside the separate
            ' IsDeleted.
            .IsDraft = IsDraftOrDeleted
            .IsDeleted = IsDeleted

            ' DocHasSystemEntries is True when EntryState, taken as a Short, is 2 or 3.
            .DocHasSystemEntries = CShort(EntryState).Inlist(2S, 3S)
            .ManualEntriesList = GetManualEntriesList()
        End With

        Return {esdRoot}
    End Function

    ''' <summary>
    ''' Returns List of SytemEntries for that Document,
    ''' that Entries is made by System, not Customer
    ''' </summary>
    Public Overrides Function GenerateSystemEntries() As List(Of EntriesEngine.EntriesRow)
        ' Builds the ledger entries the system posts for this return, in a fixed order: cost
        ' entries, material income, material VAT, other income, then other VAT. SummNCC holds
        ' national amounts; buyer-side entries carry the document-currency amount in SummCurr.
        ' Analytic codes come from the document's groups only when analytics are enabled and the
        ' account carries that analytic.
        Dim idx As Integer
        Dim TransSumm As Decimal
        Dim TransCostSumm As Decimal
        Dim TransIncomeSumm As Decimal
        Dim TotalMTSumm As Decimal = 0.0
        Dim TotalMTIncomeSumm As Decimal = 0.0
        Dim RestSumma As Decimal
        Dim VATSumma As Decimal
        Dim TotalVATSumma As Decimal = 0.0
        Dim TotalVATSummaCurr As Decimal = 0.0
        Dim TotalOtherVATSumma As Decimal = 0.0
        Dim TotalOtherVATSummaCurr As Decimal = 0.0
        Dim DocSpecRow As MTInvoiceRetail.MTInvoiceSpecificationRow
        Dim LastMTIdx As Integer
        Dim CRacc_an1, CRacc_an2, DRacc_an1, DRacc_an2 As String
        Dim ExpAcc_an1, ExpAcc_an2, CostAcc_an1, CostAcc_an2, VATAcc_an1, VATAcc_an2 As String
        Dim acc As AccountsCacheRow

        Dim lstSp2, lstSp9, lstVATIncome, lstIncomeByOtherMT, lstVATIncome_2, lstResult As New List(Of EntriesEngine.EntriesRow)

        ' The accounts cache is refreshed first, because every analytic flag below is read from
        ' it.
        BOS.Cache.Accounts.ReloadIfNecessary()

        ' With a base, cost entries come from the stock history rows whose fBASE is this
        ' document's ISN. Each such row for the material and row ID gives one entry, debiting the
        ' history's account and crediting the row's expense account for the history's cost sum.
        If BaseISN <> Guid.Empty Then
            Using MTPrice_Acc As New SqlCommand
                With MTPrice_Acc
                    .Connection = BOS.Connection
                    .CommandText = "SELECT H.fACC, H.fROWID, H.fCOSTSUMM, A.fANALYTIC1, A.fANALYTIC2" _
                        & " FROM MTHI AS H" _
                        & " INNER JOIN CHARTOFACC AS A" _
                        & "     ON H.fACC = A.fACC" _
                        & " WHERE H.fBASE = @ISN AND H.fMTID = @MTID" _
                        & " ORDER BY fTRANS "
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                    ' One command serves all material rows and only @MTID changes, so the query
                    ' runs once per material row; a row with several history entries yields
                    ' several cost entries.
                    .Parameters.Add("@MTID", SqlDbType.Int)


                    For Each DocSpecRow In MTList
                        If DocSpecRow.ItemType = CStr(InvoiceRowType.Materials) Then

                            ExpAcc_an1 = ""
                            ExpAcc_an2 = ""

                            ' The expense account's analytics are reset and resolved per material
                            ' row before its history is read.
                            If ParamAnalyticsCount <> 0 AndAlso Not String.IsNullOrWhiteSpace(DocSpecRow.ExpenseSyntAcc) Then
                                acc = BOS.Cache.Accounts.GetAccountByCode(DocSpecRow.ExpenseSyntAcc, False)

                                If acc IsNot Nothing Then
                                    If acc.Analytic1 Then
                                        ExpAcc_an1 = AnalyticGroup1
                                    End If

                                    If acc.Analytic2 Then
                                        ExpAcc_an2 = AnalyticGroup2
                                    End If
                                End If
                            End If

                            .Parameters("@MTID").Value = DocSpecRow.ItemID

                            Using MYDR As SqlDataReader = .ExecuteReader

                                With MYDR
                                    Dim fACC_Column As Integer
                                    Dim f_COSTSUMM_Column As Integer
                                    Dim f_ANALYTIC1_Column As Integer
                                    Dim f_ANALYTIC2_Column As Integer

                                    Dim frowid_Column As Integer
                                    Dim fDebetSumm As Decimal

                                    fACC_Column = .GetOrdinal("fACC")
                                    f_COSTSUMM_Column = .GetOrdinal("fCOSTSUMM")
                                    f_ANALYTIC1_Column = .GetOrdinal("fANALYTIC1")
                                    f_ANALYTIC2_Column = .GetOrdinal("fANALYTIC2")

                                    frowid_Column = .GetOrdinal("fROWID")
                                    While .Read

                                        fDebetSumm = MYDR.GetDecimal(f_COSTSUMM_Column)

                                        ' History rows of the same material that belong to another
                                        ' row of this document are skipped, as are zero cost sums.
                                        If DocSpecRow.RowID = MYDR.GetInt32(frowid_Column) Then

                                            If fDebetSumm <> 0 Then

                                                ' Both sides use the national currency, so SummCurr
                                                ' copies SummNCC.
                                                lstSp2.Add(New EntriesEngine.EntriesRow(Me) With {
                                                                                     .SyntAccountCodeDb = MYDR.GetString(fACC_Column),
                                                                                     .PartCodeDb = "",
                                                                                     .Analytic1CodeDb = If(MYDR.GetBoolean(f_ANALYTIC1_Column), AnalyticGroup1, ""),
                                                                                     .Analytic2CodeDb = If(MYDR.GetBoolean(f_ANALYTIC2_Column), AnalyticGroup2, ""),
                                                                                     .CurrCodeDb = BOS.NCC,
                                                                                     .SyntAccountCodeCr = DocSpecRow.ExpenseSyntAcc,
                                                                                     .PartCodeCr = "",
                                                                                     .Analytic1CodeCr = ExpAcc_an1,
                                                                                     .Analytic2CodeCr = ExpAcc_an2,
                                                                                     .CurrCodeCr = BOS.NCC,
                                                                                     .SummNCC = fDebetSumm,
                                                                                     .SummCurr = .SummNCC,
                                                                                     .Comment = Comment,
                                                                                     .Op = OpENTRIES_Miscellaneous,
                                                                                     .IsSystemGenerated = True
                                                                                 })

                                            End If
                                        End If
                                    End While


                                End With
                            End Using

                        End If
                    Next
                End With
            End Using

        Else
            ' Without a base, LastMTIdx marks the last material row, which takes the cost rounding
            ' remainder below. With a base it stays 0 and is not read.
            For idx = MTList.Count - 1 To 0 Step -1
                If MTList(idx).ItemType = CStr(InvoiceRowType.Materials) Then
                    LastMTIdx = idx
                    Exit For
                End If
            Next
        End If

        CostAcc_an1 = ""
        CostAcc_an2 = ""
        DRacc_an1 = ""
        DRacc_an2 = ""
        CRacc_an1 = ""
        CRacc_an2 = ""

        ' The buyer account's analytics are resolved once and reused on the credit side of every
        ' income and VAT entry.
        If ParamAnalyticsCount <> 0 AndAlso Not String.IsNullOrWhiteSpace(BuyerSyntAcc) Then
            acc = BOS.Cache.Accounts.GetAccountByCode(BuyerSyntAcc, False)

            If acc IsNot Nothing Then
                If acc.Analytic1 Then
                    CRacc_an1 = AnalyticGroup1
                End If

                If acc.Analytic2 Then
                    CRacc_an2 = AnalyticGroup2
                End If
            End If
        End If

        For idx = 0 To MTList.Count - 1
            DocSpecRow = MTList(idx)
            VATSumma = 0D
            TransSumm = 0D
            ' Only with CostWithInVAT is the VAT inside Summa, so only then is it subtracted from
            ' the income entries. Otherwise VATSumma and TransSumm stay 0.
            If VATType = CostWithInVAT AndAlso DocSpecRow.VAT Then
                VATSumma = BOS.CS.CalcVATAmountByType(DocSpecRow.Summa, VATType, 2)
                TransSumm = (VATSumma * CurrExChngRate / CurrExChngBase).RoundAs(2)
            End If

            DRacc_an1 = ""
            DRacc_an2 = ""

            ' The income account's analytics are reset and resolved per row, since rows may use
            ' different income accounts.
            If ParamAnalyticsCount <> 0 AndAlso Not String.IsNullOrWhiteSpace(DocSpecRow.IncomeSyntAcc) Then
                acc = BOS.Cache.Accounts.GetAccountByCode(DocSpecRow.IncomeSyntAcc, False)

                If acc IsNot Nothing Then
                    If acc.Analytic1 Then
                        DRacc_an1 = AnalyticGroup1
                    End If

                    If acc.Analytic2 Then
                        DRacc_an2 = AnalyticGroup2
                    End If
                End If
            End If

            If DocSpecRow.ItemType = CStr(InvoiceRowType.Materials) Then

                ' Without a base, each material's cost is moved from its cost account to its
                ' expense account. TransCostSumm converts the row cost. At LastMTIdx, RestSumma
                ' takes the difference between converting the total and summing the converted
                ' rows; it is 0 before that. For example, three costs of 1.00 at rate 1 and base 3
                ' give entries of 0.33, 0.33 and 0.34.
                If BaseISN = Guid.Empty Then
                    TransCostSumm = (DocSpecRow.CostSumma * CurrExChngRate / CurrExChngBase).RoundAs(2)
                    TotalMTSumm += DocSpecRow.CostSumma
                    TotalMTIncomeSumm += TransCostSumm
                    If idx = LastMTIdx Then
                        RestSumma = (TotalMTSumm * CurrExChngRate / CurrExChngBase).RoundAs(2) - TotalMTIncomeSumm
                    End If
                    ExpAcc_an1 = ""
                    ExpAcc_an2 = ""

                    If ParamAnalyticsCount <> 0 AndAlso Not String.IsNullOrWhiteSpace(DocSpecRow.ExpenseSyntAcc) Then
                        acc = BOS.Cache.Accounts.GetAccountByCode(DocSpecRow.ExpenseSyntAcc, False)

                        If acc IsNot Nothing Then
                            If acc.Analytic1 Then
                                ExpAcc_an1 = AnalyticGroup1
                            End If

                            If acc.Analytic2 Then
                                ExpAcc_an2 = AnalyticGroup2
                            End If
                        End If
                    End If

                    CostAcc_an1 = ""
                    CostAcc_an2 = ""

                    If ParamAnalyticsCount <> 0 AndAlso Not String.IsNullOrWhiteSpace(DocSpecRow.CostSyntAcc) Then
                        acc = BOS.Cache.Accounts.GetAccountByCode(DocSpecRow.CostSyntAcc, False)

                        If acc IsNot Nothing Then
                            If acc.Analytic1 Then
                                CostAcc_an1 = AnalyticGroup1
                            End If

                            If acc.Analytic2 Then
                                CostAcc_an2 = AnalyticGroup2
                            End If
                        End If
                    End If

                    lstSp2.Add(New EntriesEngine.EntriesRow(Me) With {
                           .SyntAccountCodeDb = DocSpecRow.CostSyntAcc,
                           .PartCodeDb = "",
                           .Analytic1CodeDb = CostAcc_an1,
                           .Analytic2CodeDb = CostAcc_an2,
                           .CurrCodeDb = BOS.NCC,
                           .SyntAccountCodeCr = DocSpecRow.ExpenseSyntAcc,
                           .PartCodeCr = "",
                           .Analytic1CodeCr = ExpAcc_an1,
                           .Analytic2CodeCr = ExpAcc_an2,
                           .CurrCodeCr = BOS.NCC,
                           .SummNCC = TransCostSumm + RestSumma
                       })
                    ' Both sides use the national currency, so SummCurr equals SummNCC.
                    lstSp2(lstSp2.Count - 1).SummCurr = lstSp2(lstSp2.Count - 1).SummNCC
                    lstSp2(lstSp2.Count - 1).Comment = Comment
                    lstSp2(lstSp2.Count - 1).Op = OpENTRIES_Miscellaneous
                    lstSp2(lstSp2.Count - 1).IsSystemGenerated = True

                End If
                ' The income entry debits the income account and credits the buyer account, with
                ' the buyer code as party and the document currency. SummCurr is the row sum less
                ' included VAT, and SummNCC is its converted value less the converted VAT.
                TransIncomeSumm = (DocSpecRow.Summa * CurrExChngRate / CurrExChngBase).RoundAs(2)
                lstSp9.Add(New EntriesEngine.EntriesRow(Me) With {
                                       .SyntAccountCodeDb = DocSpecRow.IncomeSyntAcc,
                                       .PartCodeDb = "",
                                       .Analytic1CodeDb = DRacc_an1,
                                       .Analytic2CodeDb = DRacc_an2,
                                       .CurrCodeDb = BOS.NCC,
                                       .SyntAccountCodeCr = BuyerSyntAcc,
                                       .PartCodeCr = BuyerCode,
                                       .Analytic1CodeCr = CRacc_an1,
                                       .Analytic2CodeCr = CRacc_an2,
                                       .CurrCodeCr = CurrCode,
                                       .SummNCC = TransIncomeSumm - TransSumm,
                                       .SummCurr = DocSpecRow.Summa - VATSumma,
                                       .Comment = Comment,
                                       .Op = OpENTRIES_Miscellaneous,
                                       .IsSystemGenerated = True
                                   })

                ' VAT is recomputed here for any VAT type, not only CostWithInVAT, and summed in
                ' document and national currency for the single material VAT entry.
                If DocSpecRow.VAT Then
                    VATSumma = BOS.CS.CalcVATAmountByType(DocSpecRow.Summa, VATType, 2)
                    TransIncomeSumm = (VATSumma * CurrExChngRate / CurrExChngBase).RoundAs(2)
                    TotalVATSumma += VATSumma
                    TotalVATSummaCurr += TransIncomeSumm
                End If
            Else
                ' Non-material rows produce the same income entry, but into their own list and VAT
                ' totals, so they appear after the material entries.
                TransIncomeSumm = (DocSpecRow.Summa * CurrExChngRate / CurrExChngBase).RoundAs(2)

                lstIncomeByOtherMT.Add(New EntriesEngine.EntriesRow(Me) With {
                                       .SyntAccountCodeDb = DocSpecRow.IncomeSyntAcc,
                                       .PartCodeDb = "",
                                       .Analytic1CodeDb = DRacc_an1,
                                       .Analytic2CodeDb = DRacc_an2,
                                       .CurrCodeDb = BOS.NCC,
                                       .SyntAccountCodeCr = BuyerSyntAcc,
                                       .PartCodeCr = BuyerCode,
                                       .Analytic1CodeCr = CRacc_an1,
                                       .Analytic2CodeCr = CRacc_an2,
                                       .CurrCodeCr = CurrCode,
                                       .SummNCC = TransIncomeSumm - TransSumm,
                                       .SummCurr = DocSpecRow.Summa - VATSumma,
                                       .Comment = Comment,
                                       .Op = OpENTRIES_Miscellaneous,
                                       .IsSystemGenerated = True
                                   })

                If DocSpecRow.VAT Then
                    VATSumma = BOS.CS.CalcVATAmountByType(DocSpecRow.Summa, VATType, 2)
                    TransIncomeSumm = (VATSumma * CurrExChngRate / CurrExChngBase).RoundAs(2)
                    TotalOtherVATSumma += VATSumma
                    TotalOtherVATSummaCurr += TransIncomeSumm
                End If
            End If

        Next

        VATAcc_an1 = ""
        VATAcc_an2 = ""

        ' The VAT account's analytics are looked up only when there is national VAT to post.
        If TotalVATSummaCurr <> 0 OrElse TotalOtherVATSummaCurr <> 0 Then
            If ParamAnalyticsCount <> 0 AndAlso Not String.IsNullOrWhiteSpace(VATSyntAcc) Then
                acc = BOS.Cache.Accounts.GetAccountByCode(VATSyntAcc, False)

                If acc IsNot Nothing Then
                    If acc.Analytic1 Then
                        VATAcc_an1 = AnalyticGroup1
                    End If

                    If acc.Analytic2 Then
                        VATAcc_an2 = AnalyticGroup2
                    End If
                End If
            End If
        End If

        If TotalVATSummaCurr <> 0 Then

            ' Each VAT list holds at most one entry: the total for its row kind, debiting the VAT
            ' account and crediting the buyer.
            lstVATIncome.Add(New EntriesEngine.EntriesRow(Me) With {
           .SyntAccountCodeDb = VATSyntAcc,
           .PartCodeDb = "",
           .Analytic1CodeDb = VATAcc_an1,
           .Analytic2CodeDb = VATAcc_an2,
           .CurrCodeDb = BOS.NCC,
           .SyntAccountCodeCr = BuyerSyntAcc,
           .PartCodeCr = BuyerCode,
           .Analytic1CodeCr = CRacc_an1,
           .Analytic2CodeCr = CRacc_an2,
           .CurrCodeCr = CurrCode,
           .SummNCC = TotalVATSummaCurr,
           .SummCurr = TotalVATSumma,
           .Comment = Comment,
           .Op = OpENTRIES_Miscellaneous,
           .IsSystemGenerated = True
       })
        End If

        If TotalOtherVATSummaCurr <> 0 Then

            lstVATIncome_2.Add(New EntriesEngine.EntriesRow(Me) With {
           .SyntAccountCodeDb = VATSyntAcc,
           .PartCodeDb = "",
           .Analytic1CodeDb = VATAcc_an1,
           .Analytic2CodeDb = VATAcc_an2,
           .CurrCodeDb = BOS.NCC,
           .SyntAccountCodeCr = BuyerSyntAcc,
           .PartCodeCr = BuyerCode,
           .Analytic1CodeCr = CRacc_an1,
           .Analytic2CodeCr = CRacc_an2,
           .CurrCodeCr = CurrCode,
           .SummNCC = TotalOtherVATSummaCurr,
           .SummCurr = TotalOtherVATSumma,
           .Comment = Comment,
           .Op = OpENTRIES_Miscellaneous,
           .IsSystemGenerated = True
       })
        End If

        ' The cost and income lists go through modDocs.CompactEntries before the result is
        ' assembled; the VAT lists are not passed to it.
        modDocs.CompactEntries(lstSp2)
        modDocs.CompactEntries(lstSp9)
        modDocs.CompactEntries(lstIncomeByOtherMT)
        ' If the converted document VAT differs from the sum of converted row VATs, the material
        ' VAT entry is set so that both VAT entries together equal the document VAT in both
        ' currencies. Without a material VAT entry, the other VAT entry takes the whole document
        ' VAT. With neither entry, nothing is adjusted.
        If (SummVAT * CurrExChngRate / CurrExChngBase).RoundAs(2) <> TotalVATSummaCurr + TotalOtherVATSummaCurr Then
            If lstVATIncome.Count <> 0 Then
                lstVATIncome(0).SummCurr = SummVAT - TotalOtherVATSumma
                lstVATIncome(0).SummNCC = (SummVAT * CurrExChngRate / CurrExChngBase).RoundAs(2) - TotalOtherVATSummaCurr
            ElseIf lstVATIncome_2.Count <> 0 Then
                lstVATIncome_2(0).SummCurr = SummVAT
                lstVATIncome_2(0).SummNCC = (SummVAT * CurrExChngRate / CurrExChngBase).RoundAs(2)
            End If

        End If

        For Each lstItem As EntriesEngine.EntriesRow In lstSp2
            lstResult.Add(lstItem)
        Next
        For Each lstItem As EntriesEngine.EntriesRow In lstSp9
            lstResult.Add(lstItem)
        Next
        For Each lstItem As EntriesEngine.EntriesRow In lstVATIncome
            lstResult.Add(lstItem)
        Next
        For Each lstItem As EntriesEngine.EntriesRow In lstIncomeByOtherMT
            lstResult.Add(lstItem)
        Next
        For Each lstItem As EntriesEngine.EntriesRow In lstVATIncome_2
            lstResult.Add(lstItem)
        Next

        Return lstResult
    End Function

#End Region

End Class
