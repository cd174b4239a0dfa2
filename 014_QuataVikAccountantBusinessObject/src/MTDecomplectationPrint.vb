' Builds a print-ready view of a materials decomplectation document: header text, analytic
' captions, expense and income storages, company requisites, and two row lists, MTComplectation
' for incoming result materials and Complect for the consumed expense side. The constructor
' chooses its source. A document stored in the database that is not draft or deleted is read from
' posted movement rows, which are split by their debit/credit bit. Any other document is built
' from its own specification and selected parties. Expense rows are merged by Compact before they
' reach Complect, and Summ is computed last from the result rows.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.PrintUtils

Public Class MTDecomplectationPrint
    Implements IAnalyticable

    Public Property DocNum As String = String.Empty
    Public Property DocDate As String = String.Empty
    Public Property Comment As String = String.Empty
    Public Property Company As CompanyRequisites
    Public Property StorageExpense As Directories.StoragesRow
    Public Property StorageIncome As Directories.StoragesRow
    ''' <summary>
    ''' Rounded total of the Summ values in MTComplectation, set at the end of the constructor; for
    ''' documents built from their specification every result Summ is 0, so this is 0 too.
    ''' </summary>
    Public Property Summ As Decimal = System.Decimal.Zero
    Public Property MTComplectation As BindingList(Of MTDecomplectationResultGridRow)
    Public Property Complect As BindingList(Of MTDecomplectationExpenseGridRow)

    Public Property AnalyticGroup1Code As String = String.Empty Implements IAnalyticable.AnalyticGroup1Code
    Public Property AnalyticGroup1Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup1Caption
    Public Property AnalyticGroup2Code As String = String.Empty Implements IAnalyticable.AnalyticGroup2Code
    Public Property AnalyticGroup2Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup2Caption

    ''' <summary>
    ''' Fills every property from Doc, using BOS for the database connection, the caches and the
    ''' analytic captions; expense rows are collected in a local list first so Compact can merge
    ''' them before Complect is filled.
    ''' </summary>
    Sub New(ByVal Doc As MTDecomplectation, ByVal BOS As BusinessObjectsServer)

        With Doc
            ' Date.MinValue is treated as "no date", so DocDate stays an empty string instead of
            ' printing a minimum date.
            If .DocDate <> Date.MinValue Then
                Me.DocDate = .DocDate.FormatDDMMYY
            End If

            Me.DocNum = .DocNum
            Me.Comment = .Comment.Trim

            Me.AnalyticGroup1Code = .AnalyticGroup1
            Me.AnalyticGroup2Code = .AnalyticGroup2
            Me.AnalyticGroup1Caption = Utils.GetAnalyticCaptionByCode(BOS, .AnalyticGroup1, True)
            Me.AnalyticGroup2Caption = Utils.GetAnalyticCaptionByCode(BOS, .AnalyticGroup2, False)

            ' A storage code missing from the cache still yields a row: a new StoragesRow carrying
            ' only the trimmed code, so StorageExpense and StorageIncome are never Nothing and the
            ' code can still be printed.
            Dim CurRow As Directories.StoragesRow = BOS.Cache.Storages.GetStorageByCode(.StorageExpense.Trim, True)
            If CurRow Is Nothing Then
                Me.StorageExpense = New Directories.StoragesRow
                Me.StorageExpense.Code = .StorageExpense.Trim
            Else
                Me.StorageExpense = CurRow
            End If

            CurRow = BOS.Cache.Storages.GetStorageByCode(.StorageIncome.Trim, True)
            If CurRow Is Nothing Then
                Me.StorageIncome = New Directories.StoragesRow
                Me.StorageIncome.Code = .StorageIncome.Trim
            Else
                Me.StorageIncome = CurRow
            End If

            Me.Company = New PrintUtils.CompanyRequisites(BOS)


        End With

        ' формируем расходную часть
        Dim ListOfComplect As New List(Of MTDecomplectationExpenseGridRow)

        ' формируем приходную часть
        Me.MTComplectation = New BindingList(Of MTDecomplectationResultGridRow)
        Me.Complect = New BindingList(Of MTDecomplectationExpenseGridRow)

        ' Only posted documents have movement rows in MTHI keyed by the document ISN; everything
        ' else is rebuilt from the in-memory document.
        If Doc.StoredInDb AndAlso Not Doc.IsDraftOrDeleted Then
            Using Cmd As New SqlClient.SqlCommand
                With Cmd
                    .Connection = BOS.Connection
                    .CommandTimeout = BOS.ReportQueryTimeout
                    ' The CTE unions two sets: movements of this document matched to
                    ' decomplectation list lines on material, row id and document ISN, keeping
                    ' their list row number; and movements of the document with fDBCR = @DBCR,
                    ' given row number 0. Price is cost sum over quantity rounded to 4 places, or
                    ' 0 when quantity is 0. Ordering by row number and then fDBCR puts row-0
                    ' entries first.
                    .CommandText =
                        " WITH LIST  AS (" &
                        "     SELECT L.fROWNUM, HI.fMTID, HI.fACC" &
                        "     , (CASE WHEN HI.fQTY <> 0 THEN ROUND(HI.fCOSTSUMM / HI.fQTY, " & 4 & ") ELSE 0 END) AS fPRICE" &
                        "     , HI.fCOSTSUMM, HI.fQTY, HI.fDBCR" &
                        "     FROM MTHI AS HI" &
                        "     INNER JOIN MTDECOMPLECTATIONLIST AS L" &
                        "              ON (HI.fMTID = L.fMTID AND HI.fROWID = L.fROWID AND HI.fBASE = L.fISN )" &
                        "     WHERE HI.fBASE = @ISN" &
                        "     UNION ALL" &
                        "     SELECT CONVERT(smallint,0) AS fROWNUM, HI.fMTID, HI.fACC" &
                        "     , (CASE WHEN HI.fQTY <> 0 THEN ROUND(HI.fCOSTSUMM / HI.fQTY, " & 4 & ") ELSE 0 END) AS fPRICE" &
                        "     , HI.fCOSTSUMM, HI.fQTY, HI.fDBCR" &
                        "     FROM MTHI AS HI" &
                        "     WHERE HI.fBASE = @ISN AND HI.fDBCR = @DBCR " &
                        " ) " &
                        " SELECT L.*, M.fMTCODE, M.fCAPTION, M.fFULLCAPTION, Q.fBRIEF " &
                        " FROM LIST AS L " &
                        " INNER JOIN MATERIALS AS M " &
                        "         ON (L.fMTID = M.fMTID) " &
                        " INNER JOIN QNTUNIT AS Q " &
                        "         ON (Q.fCODE = M.fUNIT)" &
                        " ORDER BY L.fROWNUM, L.fDBCR "

                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = Doc.ISN
                    ' 0 selects the expense side in the second part of the union, matching the
                    ' False branch of the reader loop below.
                    .Parameters.Add("@DBCR", SqlDbType.Bit).Value = 0

                    Using R As SqlDataReader = .ExecuteReader
                        With R
                            ' Column ordinals are resolved once so the loop reads by index rather
                            ' than by name on every row.
                            Dim MTCode As Integer = .GetOrdinal("fMTCODE")
                            Dim Caption As Integer = .GetOrdinal("fCAPTION")
                            Dim FullCaption As Integer = .GetOrdinal("fFULLCAPTION")
                            Dim QTUBrief As Integer = .GetOrdinal("fBRIEF")
                            Dim Quantity As Integer = .GetOrdinal("fQTY")
                            Dim Price As Integer = .GetOrdinal("fPRICE")
                            Dim Summa As Integer = .GetOrdinal("fCOSTSUMM")
                            Dim SyntAcc As Integer = .GetOrdinal("fACC")
                            Dim Debit As Integer = .GetOrdinal("fDBCR")

                            While R.Read()

                                ' A false fDBCR marks an expense row and a true one marks a result
                                ' row; rows are routed to the two lists by this alone.
                                If R.GetBoolean(Debit) = False Then
                                    ' расходная часть
                                    Dim NewExpRow As New MTDecomplectationExpenseGridRow
                                    With NewExpRow
                                        .Code = R.GetString(MTCode)
                                        .Name = R.GetString(Caption)
                                        .FullName = R.GetString(FullCaption)
                                        .UnitBrief = R.GetString(QTUBrief)

                                        ' Quantity and sum are made non-negative with Math.Abs,
                                        ' but price is not: quantity -5 and cost sum -100.00 print
                                        ' as 5 and 100.00, with the SQL price ROUND(-100/-5, 4) =
                                        ' 20.
                                        .Quantity = Math.Abs(R.GetDecimal(Quantity).RoundAs(4))
                                        .Price = R.GetDecimal(Price).RoundAs(4)
                                        .SyntAcc = R.GetString(SyntAcc)
                                        .Summ = Math.Abs(R.GetDecimal(Summa).RoundAs(2))
                                    End With
                                    ListOfComplect.Add(NewExpRow)
                                Else
                                    ' приходная часть 
                                    Dim NewResRow As New MTDecomplectationResultGridRow
                                    With NewResRow
                                        .Code = R.GetString(MTCode)
                                        .Name = R.GetString(Caption)
                                        .FullName = R.GetString(FullCaption)
                                        .UnitBrief = R.GetString(QTUBrief)

                                        ' Result rows keep the sign stored in the movement, unlike
                                        ' expense rows.
                                        .Quantity = R.GetDecimal(Quantity).RoundAs(4)
                                        .Price = R.GetDecimal(Price).RoundAs(4)
                                        .SyntAcc = R.GetString(SyntAcc)
                                        .Summ = R.GetDecimal(Summa).RoundAs(2)
                                    End With
                                    Me.MTComplectation.Add(NewResRow)
                                End If
                            End While
                        End With
                    End Using

                End With
            End Using
        Else

            ' Each specification line becomes a result row with zero price and sum; FullName is
            ' filled only when the material code is found in the cache.
            For Each CurRow As MTDecomplectation.MTDecomplectationSpecificationRow In Doc.ComplectPartsList
                Dim NewMateriallsRow As New MTDecomplectationResultGridRow
                With NewMateriallsRow
                    .Code = CurRow.MTCode
                    .Name = CurRow.MTName
                    Dim MaterialsCacheRow = BOS.Cache.Materials.GetMaterialByCode(.Code, True)
                    If Not MaterialsCacheRow Is Nothing Then .FullName = MaterialsCacheRow.FullCaption.Trim
                    .UnitBrief = CurRow.UnitBrief
                    .Quantity = CurRow.Quantity
                    .Price = 0
                    .Summ = 0
                    .SyntAcc = CurRow.SyntAcc


                End With
                Me.MTComplectation.Add(NewMateriallsRow)
            Next

            ' Расход
            Dim MaterialExpCacheRow = BOS.Cache.Materials.GetMaterialByCode(Doc.MTComplectCode, True)
            ' With no selected parties, a single expense row covers the whole Doc.Quantity with
            ' zero price and sum and no SyntAcc; name fields stay unset when the complect material
            ' is not cached.
            If Doc.MTExpDocSelectedPartiesList.Count = 0 Then
                Dim NewMateriallsExpRow As New MTDecomplectationExpenseGridRow
                With NewMateriallsExpRow
                    .Code = Doc.MTComplectCode.Trim
                    If Not MaterialExpCacheRow Is Nothing Then
                        .Name = MaterialExpCacheRow.Caption.Trim
                        .FullName = MaterialExpCacheRow.FullCaption.Trim
                        .UnitBrief = MaterialExpCacheRow.UnitBrief.Trim
                    End If
                    .Quantity = Doc.Quantity
                    .Summ = 0
                    .Price = 0
                End With
                ListOfComplect.Add(NewMateriallsExpRow)
            Else

                ' Only parties with a positive expense quantity are printed; price is derived, for
                ' example ExpSumma 150 and ExpQty 4 give 37.5.
                For Each MTrow In Doc.MTExpDocSelectedPartiesList.Where(Function(x) x.ExpQty > 0)
                    Dim NewMateriallsExpRow As New MTDecomplectationExpenseGridRow
                    With NewMateriallsExpRow
                        .Code = Doc.MTComplectCode.Trim
                        If Not MaterialExpCacheRow Is Nothing Then
                            .Name = MaterialExpCacheRow.Caption.Trim
                            .FullName = MaterialExpCacheRow.FullCaption.Trim
                            .UnitBrief = MaterialExpCacheRow.UnitBrief.Trim
                        End If
                        .Quantity = MTrow.ExpQty
                        .Summ = MTrow.ExpSumma
                        If .Quantity = 0 Then .Price = 0 Else .Price = (.Summ / .Quantity).RoundAs(4)
                        .SyntAcc = MTrow.SyntAcc
                    End With
                    ListOfComplect.Add(NewMateriallsExpRow)

                Next
            End If
        End If

        ' Complect receives the merged rows, so it can hold fewer rows than were read or built.
        For Each Row As MTDecomplectationExpenseGridRow In Compact(ListOfComplect)
            Me.Complect.Add(Row)
        Next
        ' Summ comes only from the result side, never from the expense rows.
        Me.Summ = Me.MTComplectation.Sum(Function(row) row.Summ).RoundAs(2)
    End Sub


    ''' <summary>
    ''' Groups expense rows by Price and SyntAcc and returns one row per group with summed Quantity
    ''' and Summ and the descriptive fields of the group's first row. Rows of different materials
    ''' with equal price and account merge and carry the first row's Code. For example, qty 5 sum
    ''' 100 and qty 3 sum 60, both priced 20 on one account, give qty 8 sum 160. Nothing or an empty
    ''' list returns an empty list.
    ''' </summary>
    Private Function Compact(ByVal ListToCompact As List(Of MTDecomplectationExpenseGridRow)) As List(Of MTDecomplectationExpenseGridRow)

        Dim LRes As New List(Of MTDecomplectationExpenseGridRow)

        If Not IsNothing(ListToCompact) AndAlso ListToCompact.Count > 0 Then

            Dim LGroup = From Row As MTDecomplectationExpenseGridRow In ListToCompact
                         Group By Row.Price, ExpAcc = Row.SyntAcc Into GroupRow = Group

            For Each Row In LGroup
                Dim NewRow As New MTDecomplectationExpenseGridRow
                ' Decimal Nothing is 0, so both running totals start at zero.
                Dim expQuantity As Decimal = Nothing
                Dim expSumma As Decimal = Nothing
                For Each GRow As MTDecomplectationExpenseGridRow In Row.GroupRow
                    With NewRow
                        ' True for the first row of a group, and also for any later row while the
                        ' running totals still add up to zero, for example after leading rows with
                        ' zero quantity and sum; such a later row then overwrites the copied
                        ' fields.
                        If expQuantity + expSumma = 0 Then
                            .Code = GRow.Code
                            .FullName = GRow.FullName
                            .Name = GRow.Name
                            .Price = GRow.Price
                            .SyntAcc = GRow.SyntAcc
                            .UnitBrief = GRow.UnitBrief
                        End If
                        expQuantity += GRow.Quantity
                        expSumma += GRow.Summ
                    End With

                Next
                ' Totals are assigned after the loop, replacing whatever the per-row copy left in
                ' Quantity and Summ.
                NewRow.Quantity = expQuantity
                NewRow.Summ = expSumma
                LRes.Add(NewRow)

            Next
        End If
        Return LRes

    End Function

End Class
