' Repairs stored invoice amounts and renames the rouble currency code in the database reached
' through mBOS. One routine rewrites line prices and totals in MTINVOICELIST in a single
' transaction, according to each document's VAT type and discount text. Two near-identical
' routines select saved invoice and customer-return documents that have no Created log entry. They
' reload each document and spread every materials line total over its selected parties, writing
' the shares to SALES or to MTHI, with one transaction per document. The currency routine makes
' sure RUB exists, then moves every RUR reference to it table by table inside one transaction.
Imports System.Text
Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects.Engines
Imports QuataVik.Core
Imports QuataVik.Core.DataBases
Imports QuataVik.Core.Module2
Imports QuataVik.Core.DocumentLog
Imports QuataVik.Core.Qty

Namespace DBManagement
Partial Public Class DBManager
Inherits QuataVik.Core.DBManagement.DBManagerBase

    ''' <summary>
    ''' Выставление налога счетам с дискаунтом
    ''' в случае если НДС &lt;&gt; 0
    ''' </summary>
    Private Sub RestoreMTInvoiceListWithVAT()
        ' Each list holds pairs of document ISN and text read from the document body. The first
        ' holds the VAT type of invoices, the second the discount text of VAT-type-2 invoices, and
        ' the third the VAT type of the other selected document type. They are filled while a
        ' reader is open and used only after it is disposed, because the same command and
        ' connection then run the updates.
        Dim arrRG14AndRN14 As New List(Of KeyValuePair(Of Guid, String))
        Dim arrMTInvoiceRetailWithDiscount As New List(Of KeyValuePair(Of Guid, String))
        Dim arrOtherMTInvoiceRetailWithOutLog As New List(Of KeyValuePair(Of Guid, String))

        Using SqlCmd1 As New SqlCommand()
            Try
                ' Every pass below shares this one transaction, so a failure anywhere undoes all
                ' of the rounding and VAT adjustments and the exception is rethrown.
                mBOS.BeginTrans()
                With SqlCmd1
                    .Connection = mBOS.Connection

                    'Обнуление значений старого поля fSUMMA1
                    .CommandText = " UPDATE MTINVOICELIST " &
                                   " SET fSUMMA = ROUND(fSUMMA, 2), fSUMMA1 = ROUND(fSUMMA, 2) "
                    ' This runs over every MTINVOICELIST row, so each later fSUMMA1 adjustment
                    ' starts from the rounded line total; e.g. fSUMMA 12.347 leaves both fSUMMA
                    ' and fSUMMA1 at 12.35.
                    .ExecuteNonQuery()

                    'Bыставление НДС по умолчанию для мет.накладных с установленным НДС (имеющих расчеты по нескольким ценам или СП с дискаунтом)

                    .CommandText = " SELECT fISN " &
                                   "       , dbo.asf_GetRekvValue(fBODY, 'DISCOUNT') AS DISCOUNT " &
                                   " FROM DOCUMENTS " &
                                   " WHERE fDOCTYPE = " & CType(DocumentType.MTInvoiceDoc, Byte) &
                                   "    AND dbo.asf_GetRekvValue(fBODY, 'VATTYPE')  = '2' " &
                                   "  AND fISN IN (SELECT fISN FROM DOCUMENTSLOG " &
                                   "                GROUP BY fISN, fOP " &
                                   "                HAVING COUNT(fISN) = 1 AND fOP = " & CType(DocumentLogOp.Created, Byte) &
                                   ") ORDER BY fDATE, fORDERNUM "
                    ' @ConstVAT is created here and stays on the command for the two UPDATE loops
                    ' that follow.
                    .Parameters.Add("@ConstVAT", SqlDbType.Money)
                    .Parameters("@ConstVAT").Value = mBOS.Params.VAT

                    ' The query returns invoice documents whose body VATTYPE is '2' and which have
                    ' exactly one Created entry in DOCUMENTSLOG, in date and order-number order.
                    ' Entries for other operations are not limited by that HAVING. Each row comes
                    ' with the body's DISCOUNT value.
                    Using MTISNAndDiscount As SqlDataReader = .ExecuteReader
                        With MTISNAndDiscount
                            Do While .Read
                                ' Only whether the DISCOUNT text is blank matters later; the text
                                ' itself is not parsed.
                                arrMTInvoiceRetailWithDiscount.Add(New KeyValuePair(Of Guid, String)(.GetGuid(.GetOrdinal("fISN")), .GetString(.GetOrdinal("DISCOUNT"))))
                            Loop
                        End With
                    End Using

                    ' For rows flagged fVAT = 1, each amount v becomes v + ROUND(v * VAT / 100,
                    ' 2). With VAT 20, fPRICE 100.00 becomes 120.00, and 99.99 becomes 119.99
                    ' (19.998 rounds to 20.00).
                    .CommandText = " UPDATE MTINVOICELIST " &
                                   " SET fINITPRICE = fINITPRICE + Round(fINITPRICE * @ConstVAT / 100 , 2)" &
                                   "    , fPRICE =fPRICE + Round(fPRICE * @ConstVAT / 100, 2)" &
                                   "    , fSUMMA =fSUMMA + Round(fSUMMA * @ConstVAT / 100, 2)" &
                                   "    , fSUMMA1 =fSUMMA1 + Round(fSUMMA1 * @ConstVAT / 100, 2) " _
                                   & " WHERE fISN = @ISN " _
                                   & " AND fVAT = 1 "
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier)

                    ' This pass covers documents with a blank DISCOUNT and also raises fINITPRICE.
                    ' Each updated document is reloaded and gets an Edited log entry whose text is
                    ' the core resource version followed by a fixed suffix.
                    For Each data As KeyValuePair(Of Guid, String) In arrMTInvoiceRetailWithDiscount
                        If String.IsNullOrWhiteSpace(data.Value) Then
                            .Parameters("@ISN").Value = data.Key
                            .Parameters("@ConstVAT").Value = mBOS.Params.VAT
                            .ExecuteNonQuery()
                            mBOS.CS.LoadDocument(data.Key, False).WriteToLog(DocumentLogOp.Edited, QuataVik.Core.Resources.Version & " " & 6013, True)
                        End If
                    Next

                    'Баг с версии 6.61.11.1036 по 6.76.19.1018. В результате Финансовый анализ и листы прибыльности
                    '  не совпадают.
                    .CommandText = " UPDATE MTINVOICELIST " &
                                   " SET fPRICE =fPRICE + Round(fPRICE * @ConstVAT / 100 , 2)" &
                                   "    , fSUMMA =fSUMMA + Round(fSUMMA * @ConstVAT / 100 , 2)" &
                                   "    , fSUMMA1 =fSUMMA1 + Round(fSUMMA1 * @ConstVAT / 100, 2) " _
                                   & " WHERE fISN = @ISN " _
                                   & " AND fVAT = 1 "

                    ' Documents with a non-blank DISCOUNT get the same VAT increase on fPRICE,
                    ' fSUMMA and fSUMMA1, but their fINITPRICE is left as it was.
                    For Each data As KeyValuePair(Of Guid, String) In arrMTInvoiceRetailWithDiscount
                        If Not String.IsNullOrWhiteSpace(data.Value) Then
                            .Parameters("@ISN").Value = data.Key
                            .Parameters("@ConstVAT").Value = mBOS.Params.VAT
                            .ExecuteNonQuery()
                            mBOS.CS.LoadDocument(data.Key, False).WriteToLog(DocumentLogOp.Edited, QuataVik.Core.Resources.Version & " " & 6013, True)
                        End If
                    Next
                    ' Clearing both parameters leaves the following SELECT with none. They are
                    ' added again before the next UPDATE pass.
                    .Parameters.Clear()

                    ' The fDOCTYPE filter is built from the invoice and customer-return type
                    ' codes, with no state or log condition. The reader then routes each row by
                    ' fDOCTYPE: invoice rows go to arrRG14AndRN14 and any other type goes to
                    ' arrOtherMTInvoiceRetailWithOutLog, each with its VATTYPE text.
                    .CommandText = " SELECT fISN, fDOCTYPE" &
                                   " , dbo.asf_GetRekvValue(fBODY, 'VATTYPE') AS VATType " &
                                   " FROM DOCUMENTS" &
                                   " WHERE " & StringExtension.CreateListCondition("+ " & CType(DocumentType.MTInvoiceDoc, Byte) & " " & CType(DocumentType.MTReturnFromCustomerDoc, Byte), "fDOCTYPE", " ", False)

                    Using MTISNAndType As SqlDataReader = .ExecuteReader
                        With MTISNAndType
                            Do While .Read
                                If .GetByte(.GetOrdinal("fDOCTYPE")) = CType(DocumentType.MTInvoiceDoc, Byte) Then
                                    arrRG14AndRN14.Add(New KeyValuePair(Of Guid, String)(.GetGuid(.GetOrdinal("fISN")), .GetString(.GetOrdinal("VATType"))))
                                Else
                                    arrOtherMTInvoiceRetailWithOutLog.Add(New KeyValuePair(Of Guid, String)(.GetGuid(.GetOrdinal("fISN")), .GetString(.GetOrdinal("VATType"))))
                                End If
                            Loop
                        End With
                    End Using
                    ' For invoices whose VATTYPE is '2', fSUMMA1 is reduced by the VAT contained
                    ' in it: v - ROUND(v * VAT / (100 + VAT), 2), so with VAT 20, 120.00 becomes
                    ' 100.00. Every invoice raised by the first VAT pass also has VATTYPE '2', so
                    ' its fSUMMA1 drops back to about its pre-VAT value while fPRICE and fSUMMA
                    ' keep the VAT.
                    .CommandText = " UPDATE MTINVOICELIST " &
                                   " SET fSUMMA1 = fSUMMA1 - Round(fSUMMA1 * @ConstVAT / (100 + @ConstVAT), 2) " &
                                   " WHERE fISN = @ISN " _
                                   & " AND fVAT = 1 "
                    .Parameters.Add("@ConstVAT", SqlDbType.Money)
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier)
                    For Each data As KeyValuePair(Of Guid, String) In arrRG14AndRN14
                        ' The match is an exact string comparison against the raw VATTYPE text
                        ' read from the body.
                        If data.Value = "2" Then
                            .Parameters("@ISN").Value = data.Key
                            .Parameters("@ConstVAT").Value = mBOS.Params.VAT
                            .ExecuteNonQuery()
                            mBOS.CS.LoadDocument(data.Key, False).WriteToLog(DocumentLogOp.Edited, QuataVik.Core.Resources.Version & " " & 6013, True)
                        End If
                    Next

                    ' Other documents with VATTYPE '5' get fSUMMA1 - ROUND(fSUMMA1 * p / 100, 2),
                    ' where p is mBOS.Params.VATIncluded rather than the VAT rate. With p = 16.67,
                    ' 120.00 becomes 100.00 (20.004 rounds to 20.00).
                    .CommandText = " UPDATE MTINVOICELIST " &
                                   " SET fSUMMA1 = fSUMMA1 - Round(fSUMMA1 * @ConstVAT / 100, 2) " &
                                   " WHERE fISN = @ISN " _
                                   & " AND fVAT = 1"
                    For Each data As KeyValuePair(Of Guid, String) In arrOtherMTInvoiceRetailWithOutLog
                        If data.Value = "5" Then
                            .Parameters("@ISN").Value = data.Key
                            .Parameters("@ConstVAT").Value = mBOS.Params.VATIncluded
                            .ExecuteNonQuery()
                            mBOS.CS.LoadDocument(data.Key, False).WriteToLog(DocumentLogOp.Edited, QuataVik.Core.Resources.Version & " " & 6013, True)
                        End If
                    Next

                End With
                mBOS.CommitTrans()
            Catch ex As Exception
                ' Unlike the per-document catches in the two restore methods below, the whole set
                ' of updates is undone here and the caller receives the exception.
                mBOS.RollBackTrans()
                Throw
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Recomputes SALES amounts, one document at a time, from each materials line's Summa. It
    ''' covers saved invoice and customer-return documents that have no Created log entry. No log
    ''' entry is written, and a failing document is rolled back and skipped while the rest continue.
    ''' </summary>
    Private Sub RestoreMTInvoiceDocuments()

        ' All ISNs are collected first, so the reader is closed before the per-document updates
        ' run on the same connection.
        Dim arrMTInvoiceRetail_ISN As New List(Of Guid)
        'Формирование массива ISN Расходных счетов подтвержденных, но не проведенных при конвертации базы
        Using SqlCmd1 As New SqlCommand
            With SqlCmd1
                .Connection = mBOS.Connection
                ' The document must be in the Saved state, the type condition from
                ' CreateListCondition is appended directly after the state test, and the NOT IN
                ' drops any ISN that has a Created log entry. Results come oldest first, by date
                ' and order number.
                .CommandText = " SELECT fISN " _
                               & " FROM DOCUMENTS " _
                               & " WHERE fDOCSTATE = " & CType(DocumentState.Saved, Byte) _
                               & StringExtension.CreateListCondition("+ " & CType(DocumentType.MTInvoiceDoc, Byte) & " " & CType(DocumentType.MTReturnFromCustomerDoc, Byte), "fDOCTYPE", " ", True) _
                               & " AND fISN NOT IN (SELECT fISN FROM DOCUMENTSLOG WHERE fOP = " & CType(DocumentLogOp.Created, Byte) & ")" _
                               & " ORDER BY fDATE, fORDERNUM "
                Using SRdr As SqlDataReader = .ExecuteReader()
                    With SRdr
                        Dim lISNOrd As Int32 = .GetOrdinal("fISN")
                        Do While .Read()
                            arrMTInvoiceRetail_ISN.Add(.GetGuid(lISNOrd))
                        Loop
                    End With
                End Using
            End With
        End Using


        Dim doc As MTInvoiceRetail
        Using SqlCmd1 As New SqlCommand
            With SqlCmd1
                .Connection = mBOS.Connection
                ' One parameterised UPDATE is prepared once and re-executed for every party share.
                ' A SALES row is identified by the document ISN, the specification row ID, and the
                ' party's base and row.
                .CommandText = " UPDATE SALES " &
                               " SET fSUMM = @Summ, fCURSUMM = @CurSumm " _
                               & " WHERE  fBASE = @Base AND fROWID = @RowID " _
                               & " AND fPARTYBASE = @PartyBase AND fPARTYROW = @PartyRow "
                .Parameters.Add("@Summ", SqlDbType.Money)
                .Parameters.Add("@CurSumm", SqlDbType.Money)
                .Parameters.Add("@Base", SqlDbType.UniqueIdentifier)
                .Parameters.Add("@RowID", SqlDbType.Int)
                .Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier)
                .Parameters.Add("@PartyRow", SqlDbType.Int)

                Dim MTList As List(Of MTEngine.PartyRow)
                Dim MTInvoiceRow As MTInvoiceRetail.MTInvoiceSpecificationRow
                Dim fnd As MTRowFindPredicate
                Dim RowSumm, RowCurSumm, RowSummAccumulator, RowCurSummAccumulator,
                    CalcRowSumm, CalcRowCurSumm As Decimal

                For Each item As Guid In arrMTInvoiceRetail_ISN
                    ' The cast happens outside the Try, so only failures inside the per-document
                    ' transaction are caught; a Nothing result is skipped.
                    doc = CType(mBOS.CS.LoadDocument(item, False), MTInvoiceRetail)
                    If doc IsNot Nothing Then
                        Try
                            ' Any exception here rolls back only this document's SALES updates,
                            ' and the loop goes on without rethrowing. This includes the decimal
                            ' division by zero raised when a materials line has Quantity 0 and at
                            ' least one party.
                            mBOS.BeginTrans()
                            For Each MTInvoiceRow In doc.MTList
                                ' When the document is in the national currency mBOS.NCC, both
                                ' totals equal Summa. Otherwise the national amount is Summa *
                                ' CurrExChngRate / CurrExChngBase rounded to 2 places, and the
                                ' currency amount stays Summa; e.g. Summa 50, rate 420, base 1
                                ' gives 21000.00 and 50.
                                If doc.CurrCode = mBOS.NCC Then
                                    CalcRowSumm = MTInvoiceRow.Summa
                                    CalcRowCurSumm = CalcRowSumm
                                Else
                                    CalcRowSumm = RoundAs(MTInvoiceRow.Summa * doc.CurrExChngRate / doc.CurrExChngBase, 2)
                                    CalcRowCurSumm = MTInvoiceRow.Summa
                                End If
                                ' Only Materials lines are spread over parties; other line types
                                ' leave SALES untouched.
                                If MTInvoiceRow.ItemType = CType(InvoiceRowType.Materials, String) Then
                                    fnd = New MTRowFindPredicate(MTInvoiceRow.RowID)
                                    ' The parties are those the row-ID predicate selects from
                                    ' MTExpDocSelectedPartiesList; an empty result writes nothing
                                    ' for this line.
                                    MTList = doc.MTExpDocSelectedPartiesList.FindAll(AddressOf fnd.FindGridRowGtZeroQtyInList)
                                    ' The accumulators restart for each line, so the rounding
                                    ' remainder below is worked out per line.
                                    RowCurSummAccumulator = 0
                                    RowSummAccumulator = 0
                                    For Each csdrow As MTEngine.PartyRow In MTList
                                        ' Each party gets its quantity share, ExpQty / Quantity,
                                        ' of both totals, rounded to 2 places.
                                        RowSumm = RoundAs(csdrow.ExpQty * CalcRowSumm / MTInvoiceRow.Quantity, 2)
                                        RowCurSumm = RoundAs(csdrow.ExpQty * CalcRowCurSumm / MTInvoiceRow.Quantity, 2)
                                        RowSummAccumulator += RowSumm
                                        RowCurSummAccumulator += RowCurSumm
                                        ' The last party, matched by reference, absorbs the
                                        ' rounding difference so the shares add up exactly to the
                                        ' line total. A total of 100.00 over three parties of
                                        ' quantity 1 gives 33.33, 33.33 and 33.33 + (100.00 -
                                        ' 99.99) = 33.34.
                                        If csdrow Is MTList(MTList.Count - 1) Then
                                            RowSumm += CalcRowSumm - RowSummAccumulator
                                            RowCurSumm += CalcRowCurSumm - RowCurSummAccumulator
                                        End If
                                        .Parameters("@Summ").Value = RowSumm
                                        .Parameters("@CurSumm").Value = RowCurSumm
                                        .Parameters("@Base").Value = doc.ISN
                                        .Parameters("@RowID").Value = MTInvoiceRow.RowID
                                        .Parameters("@PartyBase").Value = csdrow.Base
                                        .Parameters("@PartyRow").Value = csdrow.Row
                                        .ExecuteNonQuery()
                                    Next
                                End If
                            Next
                            mBOS.CommitTrans()
                        Catch ex As Exception
                            mBOS.RollBackTrans()
                        End Try
                    End If

                Next
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Uses the same document selection and party split as RestoreMTInvoiceDocuments, but bases the
    ''' totals on each line's Summa1 and writes the shares into MTHI. It also adds an Edited log
    ''' entry to each document before committing.
    ''' </summary>
    Private Sub RestoreMTInvoiceDocsForMTHI()

        Dim arrMTInvoiceRetail_ISN As New List(Of Guid)
        'Формирование массива ISN Расходных счетов подтвержденных, но не проведенных при конвертации базы
        Using SqlCmd1 As New SqlCommand
            With SqlCmd1
                .Connection = mBOS.Connection
                ' Same selection as the SALES variant: saved invoice or customer-return documents
                ' without a Created log entry, oldest first.
                .CommandText = " SELECT fISN " _
                               & " FROM DOCUMENTS " _
                               & " WHERE fDOCSTATE = " & CType(DocumentState.Saved, Byte) _
                               & StringExtension.CreateListCondition("+ " & CType(DocumentType.MTInvoiceDoc, Byte) & " " & CType(DocumentType.MTReturnFromCustomerDoc, Byte), "fDOCTYPE", " ", True) _
                               & " AND fISN NOT IN (SELECT fISN FROM DOCUMENTSLOG WHERE fOP = " & CType(DocumentLogOp.Created, Byte) & ")" _
                               & " ORDER BY fDATE, fORDERNUM "
                Using SRdr As SqlDataReader = .ExecuteReader()
                    With SRdr
                        Dim lISNOrd As Int32 = .GetOrdinal("fISN")
                        Do While .Read()
                            arrMTInvoiceRetail_ISN.Add(.GetGuid(lISNOrd))
                        Loop
                    End With
                End Using
            End With
        End Using


        Dim doc As MTInvoiceRetail
        Using SqlCmd1 As New SqlCommand
            With SqlCmd1
                .Connection = mBOS.Connection
                ' MTHI rows are keyed like the SALES rows: document ISN, specification row ID,
                ' party base and party row.
                .CommandText = " UPDATE MTHI " &
                               " SET fSUMM = @Summ, fCURSUMM = @CurSumm " _
                               & " WHERE  fBASE = @Base AND fROWID = @RowID " _
                               & " AND fPARTYBASE = @PartyBase AND fPARTYROW = @PartyRow "
                .Parameters.Add("@Summ", SqlDbType.Money)
                .Parameters.Add("@CurSumm", SqlDbType.Money)
                .Parameters.Add("@Base", SqlDbType.UniqueIdentifier)
                .Parameters.Add("@RowID", SqlDbType.Int)
                .Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier)
                .Parameters.Add("@PartyRow", SqlDbType.Int)

                Dim MTList As List(Of MTEngine.PartyRow)
                Dim MTInvoiceRow As MTInvoiceRetail.MTInvoiceSpecificationRow
                Dim fnd As MTRowFindPredicate
                Dim RowSumm, RowCurSumm, RowSummAccumulator, RowCurSummAccumulator,
                    CalcRowSumm, CalcRowCurSumm As Decimal

                For Each item As Guid In arrMTInvoiceRetail_ISN
                    doc = CType(mBOS.CS.LoadDocument(item, False), MTInvoiceRetail)
                    If doc IsNot Nothing Then
                        Try
                            mBOS.BeginTrans()
                            For Each MTInvoiceRow In doc.MTList
                                If doc.CurrCode = mBOS.NCC Then
                                    ' Summa1 is the basis here, converted with the document's rate
                                    ' and base when its currency is not mBOS.NCC.
                                    CalcRowSumm = MTInvoiceRow.Summa1
                                    CalcRowCurSumm = CalcRowSumm
                                Else
                                    CalcRowSumm = RoundAs(MTInvoiceRow.Summa1 * doc.CurrExChngRate / doc.CurrExChngBase, 2)
                                    CalcRowCurSumm = MTInvoiceRow.Summa1
                                End If
                                If MTInvoiceRow.ItemType = CType(InvoiceRowType.Materials, String) Then
                                    fnd = New MTRowFindPredicate(MTInvoiceRow.RowID)
                                    MTList = doc.MTExpDocSelectedPartiesList.FindAll(AddressOf fnd.FindGridRowGtZeroQtyInList)
                                    RowCurSummAccumulator = 0
                                    RowSummAccumulator = 0
                                    For Each csdrow As MTEngine.PartyRow In MTList
                                        RowSumm = RoundAs(csdrow.ExpQty * CalcRowSumm / MTInvoiceRow.Quantity, 2)
                                        RowCurSumm = RoundAs(csdrow.ExpQty * CalcRowCurSumm / MTInvoiceRow.Quantity, 2)
                                        RowSummAccumulator += RowSumm
                                        RowCurSummAccumulator += RowCurSumm
                                        ' As in the SALES variant, the last party takes the
                                        ' rounding remainder so the MTHI shares sum to the line's
                                        ' totals.
                                        If csdrow Is MTList(MTList.Count - 1) Then
                                            RowSumm += CalcRowSumm - RowSummAccumulator
                                            RowCurSumm += CalcRowCurSumm - RowCurSummAccumulator
                                        End If
                                        .Parameters("@Summ").Value = RowSumm
                                        .Parameters("@CurSumm").Value = RowCurSumm
                                        .Parameters("@Base").Value = doc.ISN
                                        .Parameters("@RowID").Value = MTInvoiceRow.RowID
                                        .Parameters("@PartyBase").Value = csdrow.Base
                                        .Parameters("@PartyRow").Value = csdrow.Row
                                        .ExecuteNonQuery()
                                    Next
                                End If
                            Next
                            ' The log entry is written only after every line of the document has
                            ' been updated, inside the same Try, so a failure earlier in the
                            ' document skips it.
                            doc.WriteToLog(DocumentLogOp.Edited, QuataVik.Core.Resources.Version & " " & 6013, True)
                            mBOS.CommitTrans()
                        Catch ex As Exception
                            mBOS.RollBackTrans()
                        End Try
                    End If
                Next
            End With
        End Using
    End Sub

#Region "Change currency RUR to RUB"
    ''' <summary>
    ''' Change currency RUR to RUB
    ''' </summary>
    ''' <remarks>Version: 6.83.22.1000, 03/10/2006</remarks>
    Friend Sub ChangeRURCurrencyToRUB()
        'Check if currency "RUB" exists and create if necessary
        Using cmd As New SqlCommand
            ' This runs before the transaction starts, so an RUB row inserted here stays even if
            ' the rename below is rolled back. If RUB already exists, nothing is inserted and its
            ' captions are left unchanged.
            With cmd
                .Connection = mBOS.Connection
                .CommandText = " IF NOT EXISTS( SELECT fCUR FROM CURR " _
                               & "       WHERE fCUR = @NewCurr )  INSERT INTO CURR " _
                               & "           (fCUR, fCAPTION, fUNITNAME, fCENTNAME) " _
                               & "     VALUES (@NewCurr, @Name, @UnitName, @CentName) "
                With .Parameters
                    .Add("@NewCurr", SqlDbType.NChar, 3).Value = "RUB"
                    .Add("@Name", SqlDbType.NVarChar, 50).Value = QuataVik.Core.Resources.RussianRub
                    .Add("@UnitName", SqlDbType.NVarChar, 10).Value = QuataVik.Core.Resources.RussianRubShort
                    .Add("@CentName", SqlDbType.NVarChar, 10).Value = QuataVik.Core.Resources.RussianCent
                End With
                .ExecuteNonQuery()
            End With
        End Using
        'Change RUR --> RUB
        Try
            ' All renames share one transaction and the exception is rethrown after rollback.
            ' Order matters: the RUR row in CURR is deleted only after every table above it has
            ' been rewritten.
            mBOS.BeginTrans()
            Using Cmd As New SqlCommand
                With Cmd
                    .Connection = mBOS.Connection
                    ' The limit is 3600 seconds, an hour per statement, because several statements
                    ' rewrite whole tables.
                    .CommandTimeout = 3600
                    With .Parameters
                        .Add("@NewCurr", SqlDbType.NChar, 3).Value = "RUB"
                        .Add("@OldCurr", SqlDbType.NChar, 3).Value = "RUR"
                        ' @CurrDublicate is the text left when a currency list held both codes.
                        ' For example, 'RUR!RUB' becomes 'RUB!RUB' after the first replace and
                        ' then 'RUB' after the second.
                        .Add("@CurrDublicate", SqlDbType.NVarChar, 7).Value = "RUB!RUB"
                    End With
                    .CommandText = "UPDATE CHARTOFACC" _
                                   & " SET fCURRENCIES = Replace(fCURRENCIES, @OldCurr, @NewCurr)"
                    .ExecuteNonQuery()
                    .CommandText = "UPDATE CHARTOFACC" _
                                   & " SET fCURRENCIES = Replace(fCURRENCIES, @CurrDublicate, @NewCurr)"
                    .ExecuteNonQuery()


                    'ACCREST & #INITACCREST
                    .CommandText = "WITH TotalRems(fACC, fPARTID, INITREM, INITCURREM, REM, CURREM, ACCCOUNT) AS (" _
                                   & "  SELECT  fACC, fPARTID" _
                                   & "        , SUM(fINITREM) AS INITREM, SUM(fINITCURREM) AS INITCURREM" _
                                   & "        , SUM(fREM) AS REM, SUM(fCURREM) AS CURREM, COUNT(fACC) " _
                                   & " FROM ACCREST " _
                                   & " WHERE fCUR = @OldCurr OR fCUR = @NewCurr " _
                                   & " GROUP BY fACC, fPARTID " _
                                   & " ) " _
                                   & " UPDATE ACCREST " _
                                   & "    SET fINITREM = INITREM, fINITCURREM = INITCURREM " _
                                   & "      , fREM = REM, fCURREM = CURREM " _
                                   & " FROM ACCREST AS R " _
                                   & "    JOIN TotalRems AS TR ON R.fACC = TR.fACC AND R.fPARTID = TR.fPARTID " _
                                   & " WHERE TR.ACCCOUNT = 2 AND R.fCUR IN (@OldCurr, @NewCurr) "
                    ' For each (fACC, fPARTID) with exactly two rows across RUR and RUB, both rows
                    ' are set to the summed initial and current remainders; e.g. RUR REM 100 and
                    ' RUB REM 50 both become 150. Keys with only one of the codes are untouched.
                    .ExecuteNonQuery()

                    .CommandText = " DELETE FROM ACCREST " _
                                   & " FROM ACCREST AS A" _
                                   & " JOIN (" _
                                   & "                            SELECT  fACC, fPARTID" _
                                   & "                            FROM ACCREST" _
                                   & "                            WHERE fCUR = @OldCurr OR fCUR = @NewCurr" _
                                   & "                            GROUP BY fACC, fPARTID" _
                                   & "                            HAVING COUNT(fACC) = 2" _
                                   & "                            ) AS B" _
                                   & "                       ON A.fACC = B.fACC AND A.fPARTID = B.fPARTID " _
                                   & " WHERE fCUR = @NewCurr  "
                    ' The RUB row of every such pair is then deleted, leaving the RUR row with the
                    ' combined totals. This must follow the summing update, which needs both rows
                    ' to still exist.
                    .ExecuteNonQuery()

                    .CommandText = "UPDATE ACCREST SET fCUR = @NewCurr WHERE fCUR = @OldCurr"
                    ' The surviving RUR rows, merged or not, are then relabelled RUB.
                    .ExecuteNonQuery()


                    'ENTRIES
                    .CommandText = "UPDATE ENTRIES" _
                                   & " SET fCUR    = (CASE WHEN fCUR    = @OldCurr THEN @NewCurr ELSE fCUR END)," _
                                   & " fCURCOR = (CASE WHEN fCURCOR = @OldCurr THEN @NewCurr ELSE fCURCOR END) "
                    ' Every entry row is rewritten, and the CASE keeps any code other than RUR, so
                    ' fCUR and fCURCOR are both renamed in one pass.
                    .ExecuteNonQuery()

                    'DRAFTENTRIES
                    .CommandText = "UPDATE DRAFTENTRIES" _
                                   & " SET fCURRCODEDB = (CASE WHEN fCURRCODEDB = @OldCurr THEN @NewCurr ELSE fCURRCODEDB END)," _
                                   & " fCURRCODECR = (CASE WHEN fCURRCODECR = @OldCurr THEN @NewCurr ELSE fCURRCODECR END) "
                    ' The same CASE approach renames fCURRCODEDB and fCURRCODECR in draft entries.
                    .ExecuteNonQuery()

                    'ACCOUNTSINBANK
                    .CommandText = "UPDATE ACCOUNTSINBANK SET fCURR = @NewCurr WHERE fCURR = @OldCurr"
                    ' These single-column renames touch only rows still holding RUR. Unlike
                    ' ACCREST, nothing is merged, so rows already in RUB stay beside the renamed
                    ' ones.
                    .ExecuteNonQuery()

                    'CASHES
                    .CommandText = "UPDATE CASHES SET fCURR = @NewCurr WHERE fCURR = @OldCurr"
                    .ExecuteNonQuery()

                    'DOCUMENTS
                    .CommandText = "UPDATE DOCUMENTS SET fCUR = @NewCurr WHERE fCUR = @OldCurr"
                    .ExecuteNonQuery()

                    'SERVPRICELIST
                    .CommandText = "UPDATE SERVPRICELIST SET fCUR = @NewCurr WHERE fCUR = @OldCurr"
                    .ExecuteNonQuery()

                    'MTPRICELIST
                    .CommandText = "UPDATE MTPRICELIST SET fCUR = @NewCurr WHERE fCUR = @OldCurr"
                    .ExecuteNonQuery()

                    'MTHI
                    .CommandText = "UPDATE MTHI SET fCUR = @NewCurr WHERE fCUR = @OldCurr"
                    .ExecuteNonQuery()

                    'SALES
                    .CommandText = "UPDATE SALES SET fCUR = @NewCurr WHERE fCUR = @OldCurr"
                    .ExecuteNonQuery()

                    'QWHI
                    .CommandText = "UPDATE QWHI SET fCUR = @NewCurr WHERE fCUR = @OldCurr"
                    .ExecuteNonQuery()

                    'GROUPREVALUATIONLIST
                    .CommandText = "UPDATE GROUPREVALUATIONLIST SET fCUR = @NewCurr WHERE fCUR = @OldCurr"
                    .ExecuteNonQuery()

                    'CURREXCHG
                    ' Alter the scripts for updating the database for the version 6.83.1000
                    .CommandText = " IF EXISTS (SELECT * FROM CURREXCHG WHERE fCUR = @NewCurr ) " _
                                  & "      DELETE FROM CURREXCHG WHERE fCUR = @OldCurr" _
                                  & "                   AND fDATE IN (SELECT fDATE FROM CURREXCHG WHERE fCUR = @NewCurr)" _
                                  & "  UPDATE CURREXCHG SET fCUR = @NewCurr WHERE fCUR = @OldCurr "
                    ' When any RUB rate exists, RUR rates on dates that already have a RUB rate
                    ' are deleted first, so the rename cannot leave two RUB rates for one date.
                    ' The IF governs only the DELETE; the UPDATE runs in every case.
                    .ExecuteNonQuery()

                    'CURR
                    .CommandText = "DELETE FROM CURR WHERE fCUR = @OldCurr"
                    ' The RUR currency row is removed only after every table above has been moved
                    ' to RUB.
                    .ExecuteNonQuery()

                    'DOCUMENTS
                    .CommandText = "UPDATE DOCUMENTS " _
                                   & "    SET  fBODY = REPLACE (fBODY, 'DBCUR:' + @OldCurr, 'DBCUR:' + @NewCurr ) " _
                                   & "WHERE  fDOCTYPE = " & CType(DocumentType.CurrencyConversionDoc, Byte)
                    ' Currency-conversion document bodies hold the codes as text after 'DBCUR:'
                    ' and 'CRCUR:'. Each REPLACE rewrites every occurrence in the body, and only
                    ' documents of that type are touched.
                    .ExecuteNonQuery()

                    .CommandText = "UPDATE DOCUMENTS " _
                                   & "     SET  fBODY = REPLACE (fBODY, 'CRCUR:' + @OldCurr, 'CRCUR:' + @NewCurr ) " _
                                   & "WHERE   fDOCTYPE = " & CType(DocumentType.CurrencyConversionDoc, Byte)
                    .ExecuteNonQuery()

                    'PATTERNS
                    .CommandText = "UPDATE PATTERNS " _
                                   & "     SET  fBODY = REPLACE (fBODY, 'CURRENCYDB = ""' + @OldCurr, 'CURRENCYDB = ""' + @NewCurr) "
                    ' In the VB literal the doubled quotes yield one double-quote character, so
                    ' the search text is CURRENCYDB = followed by a quote and RUR. Only that exact
                    ' spacing matches, and every pattern row is scanned.
                    .ExecuteNonQuery()

                    .CommandText = "UPDATE PATTERNS " _
                                   & "     SET  fBODY = REPLACE (fBODY, 'CURRENCYCR = ""' + @OldCurr, 'CURRENCYCR = ""' + @NewCurr) "
                    ' Same rewrite for the CURRENCYCR setting in pattern bodies.
                    .ExecuteNonQuery()
                End With
            End Using
            mBOS.CommitTrans()
        Catch ex As Exception
            mBOS.RollBackTrans()
            Throw
        End Try

    End Sub
#End Region


End Class
End Namespace
