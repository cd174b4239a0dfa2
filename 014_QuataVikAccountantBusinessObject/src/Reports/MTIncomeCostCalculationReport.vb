' Builds a material cost-calculation report for one base document. A SQL query gathers material
' history rows from several sources and sums them per material, row, account and operation: the
' document's own rows, rows of overhead and import-declaration documents tied to it, and,
' optionally, VAT correction rows. BeforeFillRows caches column ordinals and clears a buffer, and
' ProcessDataReaderRow buffers each reader row. AfterFillRows then folds consecutive buffered
' lines that share a RowID into one report row, whose extra amounts become dynamic columns keyed
' by source document. GetOverheadsDescriptions returns those source documents with their types.
Imports System.Collections.Generic
Imports System.Linq

Namespace Reports
    Public Class MTIncomeCostCalculationDataProvider
        Inherits Core.DataProviderBase(Of MTIncomeCostCalculationRow, BusinessObjectsServer)

        Public Property BaseISN As Guid

        ''' <summary>
        ''' When set, the query also pulls VAT correction rows (op F) and AfterFillRows adds VAT
        ''' columns, so it must be set before the command is built.
        ''' </summary>
        Public Property ShowVATSumma As Boolean

        ''' <summary>
        ''' Column positions are resolved once per result set in BeforeFillRows, so
        ''' ProcessDataReaderRow can read by index.
        ''' </summary>
        Private fMTIDOrdinal As Integer
        Private fMTCodeOrdinal As Integer
        Private fMTNameOrdinal As Integer
        Private fUnitBriefOrdinal As Integer
        Private fQuantityOrdinal As Integer
        Private fSummOrdinal As Integer
        Private fVATSummOrdinal As Integer
        Private fISNOrdinal As Integer
        Private fAccOrdinal As Integer
        Private fRowIDOrdinal As Integer
        Private fOpOrdinal As Integer

        Friend Sub New(BOS As BusinessObjectsServer)
            MyBase.New(BOS)
            MyBase.LockMode = Core.LockReplacmentMode.None
        End Sub

        ''' <summary>
        ''' The LIST CTE unions three sources: the base document's own MTHI rows; overhead rows (op
        ''' O, positive cost) whose document has BaseISN as its base; and import-declaration rows
        ''' (op B) matched on the list row id or that id plus 15000. Those import rows take the
        ''' list's fBASEROWID as fROWID, so they line up with the base document's row.
        ''' </summary>
        Protected Overrides Function MakeSQLCommand() As SqlClient.SqlCommand
            Dim cm = New SqlClient.SqlCommand
                With cm
                    .Connection = BOS.Connection()
                    .CommandTimeout = BOS.ReportQueryTimeout
                    .CommandText = "WITH LIST AS ( " & _
                                "     SELECT fBASE, fMTID, fQTY, fCOSTSUMM, fCOSTVATSUMM, fACC, fROWID, fOP " & _
                                "     FROM MTHI WITH(#Lock#) " & _
                                "     WHERE fBASE = @BaseISN " & _
                                "     UNION ALL " & _
                                "     SELECT H.fBASE, H.fMTID, H.fQTY, H.fCOSTSUMM, H.fCOSTVATSUMM, H.fACC, H.fROWID, H.fOP " & _
                                "     FROM MTHI AS H WITH(#Lock#) " & _
                                "     INNER JOIN DOCUMENTS AS D WITH(#Lock#) " & _
                                "             ON H.fBASE = D.fISN " & _
                                "     WHERE H.fOP = @OverHeadOp AND D.fBASEISN = @BaseISN AND H.fCOSTSUMM > 0 " & _
                                "     UNION ALL " & _
                                "     SELECT H.fBASE, H.fMTID, H.fQTY, H.fCOSTSUMM, H.fCOSTVATSUMM, H.fACC, L.fBASEROWID AS fROWID, H.fOP " & _
                                "     FROM MTHI AS H WITH(#Lock#) " & _
                                "     INNER JOIN MTIMPORTDECLARATIONLIST AS L WITH(#Lock#) " & _
                                "             ON (H.fBASE = L.fISN AND (H.fROWID = L.fROWID OR " & _
                                "                 H.fROWID = L.fROWID + " & 15000 & ")) " & _
                                "     WHERE H.fOP = @ImpDeclOp AND L.fBASEISN = @BaseISN AND (H.fCOSTSUMM > 0 OR H.fCOSTVATSUMM > 0) "
                    ' VAT correction lines are the op F rows that share both party base and party
                    ' row with one of the base document's own rows; @VATCorrOp is added only when
                    ' this text is added.
                    If ShowVATSumma Then
                        .CommandText &= " UNION ALL " & _
                                            " SELECT H2.fBASE, H2.fMTID, H2.fQTY, H2.fCOSTSUMM, H2.fCOSTVATSUMM, H2.fACC, H2.fROWID, H2.fOP " & _
                                            " FROM MTHI AS H1 WITH(#Lock#) " & _
                                            " INNER JOIN MTHI AS H2 WITH(#Lock#) " & _
                                            "         ON (H1.fPARTYBASE = H2.fPARTYBASE AND H1.fPARTYROW = H2.fPARTYROW) " & _
                                            " WHERE H1.fBASE = @BaseISN AND H2.fOP = @VATCorrOp "
                        .Parameters.Add("@VATCorrOp", SqlDbType.Char, 1).Value = "F"
                    End If
                    ' Grouping keeps fBASE, so each contributing document stays a separate line.
                    ' Ordering by row, then descending quantity, keeps every row's lines adjacent,
                    ' which AfterFillRows relies on.
                    .CommandText &= " ) " & _
                            " SELECT L.fMTID, M.fMTCODE, M.fCAPTION AS fMTNAME, Q.fBRIEF AS fUNITBRIEF " & _
                            ", SUM(L.fQTY) AS fQUANTITY, SUM(L.fCOSTSUMM) AS fSUMMA, SUM(L.fCOSTVATSUMM) AS fVATSUMMA " & _
                            ", L.fBASE, L.fROWID, L.fACC, L.fOP " & _
                            " FROM LIST AS L " & _
                            " INNER JOIN MATERIALS AS M WITH(#Lock#) " & _
                            "         ON (L.fMTID = M.fMTID) " & _
                            " INNER JOIN QNTUNIT AS Q WITH(#Lock#) " & _
                            "         ON (Q.fCODE = M.fUNIT) " & _
                            " GROUP BY L.fMTID, M.fMTCODE, M.fCAPTION, Q.fBRIEF " & _
                            ", L.fBASE, L.fROWID, L.fACC, L.fOP " & _
                            " ORDER BY L.fROWID, fQUANTITY DESC "
                    .Parameters.Add("@BaseISN", SqlDbType.UniqueIdentifier).Value = BaseISN
                    .Parameters.Add("@OverHeadOp", SqlDbType.Char, 1).Value = "O"
                    .Parameters.Add("@ImpDeclOp", SqlDbType.Char, 1).Value = "B"
                End With
                Return cm
        End Function

        ''' <summary>
        ''' Turns the buffered lines into report rows after the reader is drained. A draft or
        ''' deleted base document yields an empty report; if the load returns Nothing, the check is
        ''' skipped and the buffer is reported.
        ''' </summary>
        Protected Overrides Sub AfterFillRows(ByVal callback As Core.RowProcessedCallback)
            Dim doc As Document = BOS.CS().LoadDocument(Me.BaseISN, False)
            ' Փաստաթղթի ներքին վիճակը հաստատված չէ կամ ջնջված է
            If doc IsNot Nothing AndAlso doc.IsDraftOrDeleted Then
                Me.Rows.Clear()
                Return
            End If

            Dim e = New Core.RowProcessedCallbackArgs
            ' The progress total is the number of distinct RowIDs, which equals the number of rows
            ' emitted, because the buffer is sorted by RowID.
            e.TotalCount = tmpResultset.Select(Function(r) r.RowID).Distinct().Count()
            e.Count = 0
            e.Rows = Me.Rows

            Dim key = ""
            Dim row As MTIncomeCostCalculationRow = Nothing

            Dim i = 0
            While i < tmpResultset.Count
                ' The first buffered line of each RowID run supplies the row's own figures; under
                ' the query order, it is the line with the largest quantity.
                row = New MTIncomeCostCalculationRow

                With row
                    .OpType = tmpResultset(i).OpType
                    .RowID = tmpResultset(i).RowID
                    .MTID = tmpResultset(i).MTID
                    .MTCode = tmpResultset(i).MTCode
                    .MTName = tmpResultset(i).MTName
                    .UnitBrief = tmpResultset(i).UnitBrief
                    .Quantity = tmpResultset(i).Quantity
                    .SyntAcc = tmpResultset(i).SyntAcc

                    ' Cost stays 0 when quantity is 0. Example: Summ 100 over Quantity 4 gives
                    ' Cost 25.0000.
                    If .Quantity <> 0 Then
                        .Cost = (tmpResultset(i).Summ / .Quantity).RoundAs(4)
                    End If

                    .Summ = tmpResultset(i).Summ.RoundAs(2)
                    .VATSumm = tmpResultset(i).VATSumm.RoundAs(2)
                    .Total = .Summ
                    .TotalVAT = .VATSumm

                    i += 1
                    ' Consumes the following lines that have the same RowID. Each one is stored
                    ' under a column name built from its source document ISN with the hyphens
                    ' removed, and these amounts are not rounded.
                    While i < tmpResultset.Count
                        If .RowID <> tmpResultset(i).RowID Then Exit While

                        ' F lines are VAT corrections: they never add to Total or to the cost
                        ' columns, only to the VAT columns.
                        If tmpResultset(i).OpType <> "F" Then
                            key = "Col_" & tmpResultset(i).ISN.ToString.Replace("-", "")
                            .DynamicValue("fDistrSumma_" & key) = tmpResultset(i).Summ
                            .Total += tmpResultset(i).Summ
                        End If
                        ' When VAT is shown, every following line, F or not, contributes a VAT
                        ' column and adds to TotalVAT.
                        If ShowVatSumma Then
                            key = "Col_VAT_" & tmpResultset(i).ISN.ToString.Replace("-", "")
                            .DynamicValue("fDistrSummaVAT_" & key) = tmpResultset(i).VATSumm
                            .TotalVAT += tmpResultset(i).VATSumm
                        End If

                        i += 1
                    End While

                    ' Example: Total 120 (own 100 plus an overhead of 20) over Quantity 4 gives
                    ' MTUnitCost 30.0000.
                    If .Quantity <> 0 Then
                        .MTUnitCost = (.Total / .Quantity).RoundAs(4)
                    End If
                End With

                Me.AddRow(row)

                ' Count advances once per emitted report row, so it ends equal to TotalCount.
                If callback IsNot Nothing Then
                    e.Count += 1
                    callback.Invoke(e)
                End If
            End While
        End Sub

        ''' <summary>
        ''' Buffer filled by ProcessDataReaderRow and cleared in BeforeFillRows, so each fill starts
        ''' empty.
        ''' </summary>
        Private tmpResultset As New List(Of MTIncomeCostCalculationRow)

        ''' <summary>
        ''' Resolves ordinals by column name before any row is read; fBASE feeds the ISN field,
        ''' which names the dynamic columns.
        ''' </summary>
        Protected Overrides Sub BeforeFillRows(ByVal reader As SqlClient.SqlDataReader)
            tmpResultset.Clear()

            With reader
                fMTIDOrdinal = .GetOrdinal("fMTID")
                fMTCodeOrdinal = .GetOrdinal("fMTCode")
                fMTNameOrdinal = .GetOrdinal("fMTNAME")
                fUnitBriefOrdinal = .GetOrdinal("fUNITBRIEF")
                fQuantityOrdinal = .GetOrdinal("fQUANTITY")
                fSummOrdinal = .GetOrdinal("fSUMMA")
                fVATSummOrdinal = .GetOrdinal("fVATSUMMA")
                fISNOrdinal = .GetOrdinal("fBASE")
                fAccOrdinal = .GetOrdinal("fACC")
                fRowIDOrdinal = .GetOrdinal("fROWID")
                fOpOrdinal = .GetOrdinal("fOP")
            End With
        End Sub

        ''' <summary>
        ''' Copies one reader row into the buffer as read, without rounding; each typed getter
        ''' throws if its column is a database NULL.
        ''' </summary>
        Protected Overrides Sub ProcessDataReaderRow(ByVal reader As SqlClient.SqlDataReader)
            Dim row = New MTIncomeCostCalculationRow
            row.MTID = reader.GetInt32(fMTIDOrdinal)
            row.MTCode = reader.GetString(fMTCodeOrdinal)
            row.MTName = reader.GetString(fMTNameOrdinal)
            row.UnitBrief = reader.GetString(fUnitBriefOrdinal)
            row.Quantity = reader.GetDecimal(fQuantityOrdinal)
            row.Summ = reader.GetDecimal(fSummOrdinal)
            row.VATSumm = reader.GetDecimal(fVATSummOrdinal)
            row.ISN = reader.GetGuid(fISNOrdinal)
            row.SyntAcc = reader.GetString(fAccOrdinal)
            row.RowID = reader.GetInt32(fRowIDOrdinal)
            row.OpType = reader.GetString(fOpOrdinal)

            tmpResultset.Add(row)
        End Sub

        ''' <summary>
        ''' Returns the documents behind the dynamic columns, added in date then order-number order.
        ''' These are overhead documents with fDOCSTATE 2 whose base is ISN, and import declarations
        ''' whose linked rows for ISN sum to a positive cost, or a positive VAT when ShowVATSumma is
        ''' set. With ShowVATSumma, it also adds the bases of VAT correction rows, typed as
        ''' MTVATCorrectionDoc.
        ''' </summary>
        Public Function GetOverheadsDescriptions(ByVal ISN As Guid, ByVal ShowVATSumma As Boolean) As Dictionary(Of Guid, DocumentType)
            Dim result = New Dictionary(Of Guid, DocumentType)
            Using cm = New SqlClient.SqlCommand
                With cm
                    .Connection = BOS.Connection()
                    .CommandTimeout = BOS.ReportQueryTimeout
                    .CommandText = " SELECT fISN, fDOCTYPE, fDATE, fORDERNUM FROM DOCUMENTS WITH (INDEX = I_fBASEISN) " & _
                            " WHERE fDOCTYPE = @OverHeadType AND fBASEISN = @BaseISN AND fDOCSTATE = @DocState " & _
                            " UNION ALL " & _
                            " SELECT fISN, fDOCTYPE, fDATE, fORDERNUM FROM DOCUMENTS " & _
                            " WHERE fDOCTYPE = @ImpDeclType AND fDOCSTATE = @DocState " & _
                            "   AND fISN IN (SELECT L.fISN FROM MTIMPORTDECLARATIONLIST AS L " & _
                            "                INNER JOIN MTHI AS H " & _
                            "                        ON (L.fISN = H.fBASE AND (L.fROWID = H.fROWID OR " & _
                            "                            L.fROWID + " & 15000 & " = H.fROWID)) " & _
                            "                WHERE L.fBASEISN = @BaseISN " & _
                            "                GROUP BY L.fISN " & _
                            "                HAVING SUM(H.fCOSTSUMM) > 0 "
                    ' Both branches close the IN subquery's parenthesis. With VAT, the HAVING test
                    ' also accepts a positive VAT sum, and a VAT correction select follows. That
                    ' select joins on party base only, and UNION drops duplicate rows.
                    If ShowVATSumma Then
                        .CommandText &= "               OR SUM(H.fCOSTVATSUMM) > 0) " & _
                            " UNION " & _
                            " SELECT H2.fBASE AS fISN, @VATCorrType AS fDOCTYPE, H2.fDATE, H2.fORDERNUM " & _
                            " FROM MTHI AS H1 " & _
                            " INNER JOIN MTHI AS H2 " & _
                            "         ON H1.fPARTYBASE = H2.fPARTYBASE " & _
                            " WHERE H1.fBASE = @BaseISN AND H2.fOP = @VATCorrOp "
                        .Parameters.Add("@VATCorrOp", SqlDbType.Char, 1).Value = "F"
                        .Parameters.Add("@VATCorrType", SqlDbType.TinyInt).Value = DocumentType.MTVATCorrectionDoc
                    Else
                        .CommandText &= " ) "
                    End If
                    .CommandText &= " ORDER BY fDATE ASC, fORDERNUM ASC "
                    .Parameters.Add("@DocState", SqlDbType.TinyInt).Value = CByte(2)
                    .Parameters.Add("@BaseISN", SqlDbType.UniqueIdentifier).Value = ISN
                    .Parameters.Add("@OverHeadType", SqlDbType.TinyInt).Value = DocumentType.MTOverheadExpDoc
                    .Parameters.Add("@ImpDeclType", SqlDbType.TinyInt).Value = DocumentType.MTImportDeclarationDoc
                    Using reader As SqlClient.SqlDataReader = .ExecuteReader()
                        While reader.Read()
                            ' Dictionary.Add throws if the same ISN is returned twice.
                            result.Add(reader.GetGuid(0), CType(reader.GetByte(1), DocumentType))
                        End While
                    End Using
                End With
            End Using
            Return result
        End Function

    End Class

    ''' <summary>
    ''' One report line: the material's own figures, per-document distributed amounts held by name,
    ''' and the running totals.
    ''' </summary>
    Public Class MTIncomeCostCalculationRow
        Implements Core.IDynamicValue

        Public Property MTID As Integer = -1
        Public Property MTCode As String = ""
        Public Property MTName As String = ""
        Public Property UnitBrief As String = ""
        Public Property Cost As Decimal = 0
        Public Property Quantity As Decimal = 0
        Public Property SyntAcc As String = ""

        Public Property Summ As Decimal = 0
        Public Property VATSumm As Decimal = 0

        ''' <summary>
        ''' Keys are lowercased on both get and set, so names match regardless of case; a name never
        ''' set reads as 0.
        ''' </summary>
        Dim dictionary As New Dictionary(Of String, Decimal)
        Default Public Property DynamicValue(ByVal name As String) As Decimal
            Get
                name = name.ToLower
                Return If(dictionary.ContainsKey(name), dictionary(name), 0)
            End Get
            Set(ByVal value As Decimal)
                name = name.ToLower
                If dictionary.ContainsKey(name) = True Then
                    dictionary(name) = value
                Else
                    dictionary.Add(name, value)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Total is the own sum plus every non-F distributed sum; TotalVAT is the own VAT plus
        ''' every distributed VAT amount.
        ''' </summary>
        Public Property Total As Decimal = 0
        Public Property TotalVAT As Decimal = 0

        ''' <summary>
        ''' Total divided by Quantity, to 4 places; it stays 0 when Quantity is 0.
        ''' </summary>
        Public Property MTUnitCost As Decimal = 0

        Public Property RowID As Integer = -1
        Public Property OpType As String = ""
        Public Property ISN As Guid = Guid.Empty

        ''' <summary>
        ''' Exposes the indexer through IDynamicValue, boxing the Decimal; unknown names return 0.
        ''' </summary>
        Public Function GetDynamicValue(name As String) As Object Implements Core.IDynamicValue.GetDynamicValue
            Return Me.DynamicValue(name)
        End Function
    End Class
End Namespace
