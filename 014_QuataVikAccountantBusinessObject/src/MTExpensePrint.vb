' Builds a print-ready snapshot of a material expense document. It holds the header fields,
' analytics codes and captions, the storage, signatory names, and a merged list of material rows
' with their total. The constructor reads the rows from one of three sources. A document stored in
' the database that is not a draft or deleted is read from the database. Otherwise the rows come
' from the document's specification, either taken as they are or split by selected parties. Every
' source fills UnCompressedList first. Compact then merges that list into MTList, and Summ is
' computed from the merged rows.
Imports System.ComponentModel
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.PrintUtils
Imports QuataVik.Accountant.BusinessObjects.Directories

Public Class MTExpensePrint
    Implements IAnalyticable


    Public Property Company As PrintUtils.CompanyRequisites

    Public Property DocNum As String = String.Empty
    Public Property DocDate As String = String.Empty
    Public Property Comment As String = String.Empty

    Public Property StorageExpense As StoragesRow
    Public Property Mediator As String = String.Empty
    Public Property Allower As String = String.Empty
    Public Property ChiefAccountantFIO As String = String.Empty
    Public Property Demand As String = String.Empty
    Public Property Trust As String = String.Empty
    Public Property Machine As String = String.Empty

    ''' <summary>
    ''' Total of the compacted rows rounded to 2 decimals, set at the end of the constructor.
    ''' </summary>
    Public Property Summ As Decimal = 0

    ' Analytics
    Public Property AnalyticGroup1Code As String = String.Empty Implements IAnalyticable.AnalyticGroup1Code
    Public Property AnalyticGroup1Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup1Caption
    Public Property AnalyticGroup2Code As String = String.Empty Implements IAnalyticable.AnalyticGroup2Code
    Public Property AnalyticGroup2Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup2Caption

    Public Property MTList As BindingList(Of MTExpenseGridRow) = New BindingList(Of MTExpenseGridRow)


    ''' <summary>
    ''' Copied from the document before any rows are built. In-memory rows use it as their
    ''' IncomeAcc, while database rows take IncomeAcc from fOTHERCOROBJECT instead.
    ''' </summary>
    Private ExpenseSyntAcc As String = String.Empty
    ''' <summary>
    ''' Holds one entry per source row or per selected party before Compact groups them.
    ''' </summary>
    Private UnCompressedList As List(Of InnerMTExpGridRow) = New List(Of InnerMTExpGridRow)
    Public Sub New(Doc As MTExpense, BOS As BusinessObjectsServer)
        Dim expRow As InnerMTExpGridRow
        StorageExpense = New StoragesRow
        With Doc
            ' When the document date is the default value, DocDate keeps its empty string.
            If .DocDate <> Nothing Then DocDate = .DocDate.FormatDDMMYY
            DocNum = .DocNum
            Comment = .Comment.Trim

            AnalyticGroup1Code = .AnalyticGroup1
            AnalyticGroup2Code = .AnalyticGroup2

            AnalyticGroup1Caption = Utils.GetAnalyticCaptionByCode(BOS, .AnalyticGroup1, True)
            AnalyticGroup2Caption = Utils.GetAnalyticCaptionByCode(BOS, .AnalyticGroup2, False)

            ExpenseSyntAcc = Doc.ExpenseSyntAcc


            ' The code is assigned first so that the printed storage still shows it when the cache
            ' lookup below returns Nothing. A found cache row replaces the whole object.
            StorageExpense.Code = .Storage.Trim
            Dim StorIncome1 = BOS.Cache.Storages().GetStorageByCode(StorageExpense.Code, True)
            If StorIncome1 IsNot Nothing Then StorageExpense = StorIncome1

            Mediator = .Mediator
            Allower = .Allower
            ChiefAccountantFIO = .Chief
            Demand = .Demand
            Trust = .Trust.Trim
            Machine = .Machine.Trim
        End With

        ' Posted rows are read from the database, so their sums and accounts come from stored
        ' transactions rather than from the editable specification.
        If Doc.StoredInDb AndAlso Not Doc.IsDraftOrDeleted Then
            MTList = New BindingList(Of MTExpenseGridRow)
            Using comm As New SqlClient.SqlCommand
                comm.Connection = BOS.Connection
                comm.CommandTimeout = BOS.ReportQueryTimeout
                ' Joins each transaction row to its material and quantity unit, filtered by the
                ' document's ISN and ordered by fTRANS.
                comm.CommandText = _
                    " SELECT HI.fACC, HI.fQTY, HI.fCOSTSUMM, M.fMTCODE  " & _
                    ", HI.fTRANS, M.fCAPTION, HI.fMTID, HI.fROWID  " & _
                    ", M.fFULLCAPTION, Q.fBRIEF, Q.fFRACTION, HI.fOTHERCOROBJECT " & _
                    " FROM MTHI AS HI     JOIN MATERIALS AS M ON HI.fMTID = M.fMTID    " & _
                    " JOIN QNTUNIT AS Q ON Q.fCODE = M.fUNIT " & _
                    " WHERE HI.fBASE = @ISN  ORDER BY HI.fTRANS ASC "
                comm.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = Doc.ISN
                Using Reader = comm.ExecuteReader
                    ' Column ordinals are resolved once so the loop below reads fields by index.
                    Dim IndAcc As Int32 = Reader.GetOrdinal("fACC")
                    Dim IndOtherCorObject As Int32 = Reader.GetOrdinal("fOTHERCOROBJECT")
                    Dim IndQty As Int32 = Reader.GetOrdinal("fQTY")
                    Dim IndSumm As Int32 = Reader.GetOrdinal("fCOSTSUMM")
                    Dim IndName As Int32 = Reader.GetOrdinal("fCAPTION")
                    Dim IndFullName As Int32 = Reader.GetOrdinal("fFULLCAPTION")
                    Dim IndCode As Int32 = Reader.GetOrdinal("fMTCODE")
                    Dim IndBrief As Int32 = Reader.GetOrdinal("fBRIEF")
                    Dim IndFraction As Int32 = Reader.GetOrdinal("fFRACTION")
                    Dim IndRowID As Int32 = Reader.GetOrdinal("fROWID")
                    Dim IndMtID As Int32 = Reader.GetOrdinal("fMTID")
                    Do While Reader.Read
                        expRow = New InnerMTExpGridRow
                        With expRow
                            .MTID = Reader.GetInt32(IndMtID)
                            .RowID = Reader.GetInt32(IndRowID)
                            .ExpenseAcc = Reader.GetString(IndAcc)
                            .IncomeAcc = Reader.GetString(IndOtherCorObject)
                            .Name = Reader.GetString(IndName)
                            ' Falls back to the short caption when the full caption is blank or
                            ' whitespace.
                            .FullName = If(String.IsNullOrWhiteSpace(Reader.GetString(IndFullName)), .Name, Reader.GetString(IndFullName))
                            .Code = Reader.GetString(IndCode)
                            .Summ = Reader.GetDecimal(IndSumm).RoundAs(2)
                            ' fFRACTION decides whether the quantity keeps 4 decimals or is
                            ' rounded to whole units. For example, 2.345678 becomes 2.3457 with
                            ' the flag set and 2 without it.
                            If Reader.GetBoolean(IndFraction) Then
                                .Quantity = Reader.GetDecimal(IndQty).RoundAs(4)
                            Else
                                .Quantity = Reader.GetDecimal(IndQty).RoundAs(0)
                            End If
                            ' Price is derived as sum divided by quantity, so a sum of 100 over a
                            ' quantity of 3 gives 33.3333. A zero quantity skips the division and
                            ' leaves Price at its default.
                            If .Quantity <> 0 Then .Price = (.Summ / .Quantity).RoundAs(4)
                            .UnitBrief = Reader.GetString(IndBrief)
                        End With
                        UnCompressedList.Add(expRow)
                    Loop
                End Using
            End Using
        ElseIf Doc.MTExpDocSelectedPartiesList.Count() = 0 Then
            For Each MTRow In Doc.MTList
                AddRowToList(MTRow, BOS)
            Next
        Else
            For Each Row In Doc.MTList
                ' Picks only the parties attached to this row, matched by GridRow against RowId,
                ' that have a positive quantity. A row with no such party falls back to
                ' AddRowToList.
                Dim SelectedRows = Doc.MTExpDocSelectedPartiesList.Where(Function(x) x.GridRow = Row.RowId And x.ExpQty > 0)
                If SelectedRows.Count = 0 Then
                    AddRowToList(Row, BOS)
                Else
                    For Each SelectedRow In SelectedRows
                        expRow = New InnerMTExpGridRow
                        With expRow
                            .MTID = Row.MTID
                            .RowID = Row.RowId
                            ' The expense account comes from the selected party, while the income
                            ' account comes from the document.
                            .ExpenseAcc = SelectedRow.SyntAcc
                            .IncomeAcc = ExpenseSyntAcc

                            .Name = Row.MTName
                            Dim m = BOS.Cache.Materials.GetMaterialByID(.MTID, True)
                            ' FullName stays unset when the material is not found in the cache.
                            If m IsNot Nothing Then .FullName = If(String.IsNullOrWhiteSpace(m.FullCaption), m.Caption, m.FullCaption)
                            .Code = Row.MTCode
                            .Summ = SelectedRow.ExpSumma
                            .Quantity = SelectedRow.ExpQty
                            .Price = SelectedRow.Cost
                            .UnitBrief = Row.UnitBrief
                        End With
                        UnCompressedList.Add(expRow)
                    Next SelectedRow
                End If

            Next Row
        End If

        ' Compacted rows are appended to MTList, which in the database branch has just been
        ' replaced by an empty list.
        For Each CmP In Compact(UnCompressedList)
            MTList.Add(CmP)
        Next

        ' In the path without selected parties all row sums are zero, so Summ is 0.
        Summ = MTList.Sum(Function(row) row.Summ).RoundAs(2)
        Company = New PrintUtils.CompanyRequisites(BOS)
    End Sub

    ''' <summary>
    ''' Adds a specification row with its quantity but zero price and sum. ExpenseAcc and FullName
    ''' come from the cached material and keep their defaults when the material is not cached.
    ''' </summary>
    Private Sub AddRowToList(Row As MTExpense.MTExpenseSpecificationRow, BOS As BusinessObjectsServer)
        Dim Mt As MaterialsCacheRow = Nothing
        Dim newRow As New InnerMTExpGridRow
        With newRow
            .MTID = Row.MTID
            .RowID = Row.RowId
            Mt = BOS.Cache.Materials.GetMaterialByID(.MTID, True)
            If Mt IsNot Nothing Then
                .ExpenseAcc = Mt.SyntAcc
                .FullName = If(String.IsNullOrWhiteSpace(Mt.FullCaption), Mt.Caption, Mt.FullCaption)
            End If

            .IncomeAcc = ExpenseSyntAcc
            .Name = Row.MTName
            .Code = Row.MTCode
            .Price = 0
            .Summ = 0
            .Quantity = Row.Quantity
            .UnitBrief = Row.UnitBrief
        End With
        UnCompressedList.Add(newRow)
    End Sub

    ''' <summary>
    ''' Merges rows that share material ID, price, income account and expense account, after
    ''' ordering by RowID. For example, two rows of material 5 at price 10 with quantities 2 and 3
    ''' and sums 20 and 30 become one row with quantity 5 and sum 50.
    ''' </summary>
    Private Function Compact(ListToCompact As List(Of InnerMTExpGridRow)) As List(Of MTExpenseGridRow)
        Dim CmpList As List(Of MTExpenseGridRow) = New List(Of MTExpenseGridRow)
        If Not IsNothing(ListToCompact) AndAlso ListToCompact.Count > 0 Then
            Dim gr = From Row In ListToCompact
                     Order By Row.RowID
                     Group By ItemID = Row.MTID, Price = Row.Price, IncAcc = Row.IncomeAcc, ExpAcc = Row.ExpenseAcc
                     Into GroupRow = Group

            For Each Row In gr
                Dim CmpRow As New MTExpenseGridRow
                Dim CmpQty As Decimal = 0, CmpSumm As Decimal = 0
                For Each RowItm In Row.GroupRow

                    With CmpRow
                        ' Descriptive fields are copied while the running quantity plus sum is
                        ' still zero, which is normally only for the group's first item. Later
                        ' items only add to the totals.
                        If CmpQty + CmpSumm = 0 Then
                            .Code = RowItm.Code
                            .FullName = RowItm.FullName
                            .Name = RowItm.Name
                            .Price = RowItm.Price
                            .UnitBrief = RowItm.UnitBrief
                            .Quantity = RowItm.Quantity
                            .Summ = RowItm.Summ
                            .ExpenseAcc = RowItm.ExpenseAcc
                            .IncomeAcc = RowItm.IncomeAcc
                        End If
                        CmpQty += RowItm.Quantity
                        CmpSumm += RowItm.Summ
                    End With
                Next
                ' The accumulated totals overwrite the quantity and sum copied from the first
                ' item.
                CmpRow.Quantity = CmpQty
                CmpRow.Summ = CmpSumm
                CmpList.Add(CmpRow)
            Next
        End If
        Return CmpList
    End Function

    ''' <summary>
    ''' Extends the printed row with the material ID and row ID that Compact uses for ordering and
    ''' grouping. Compact returns base-type rows, so these keys do not reach MTList.
    ''' </summary>
    Public Class InnerMTExpGridRow
        Inherits MTExpenseGridRow
        Public MTID As Integer = -1
        Public RowID As Integer
    End Class
End Class
