' Builds print data for an MTMove document that has an expense storage and an income storage:
' header fields, storages, analytic captions and two material tables. The constructor is the only
' place that fills anything. It loads line items either from posted history rows in the database
' or from the document's in-memory specification, and puts them into two parallel uncompressed
' lists. When a selling price type is set, it then reprices those lists. Finally it merges rows
' through the two Compact overloads into the bound lists MTList and MTListWithSalePrice, which a
' print layout reads through the public properties.
Imports System.ComponentModel
Imports System.Text
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
''' <summary>
''' Print model for one MTMove document; all state is set in the constructor and exposed through
''' plain properties.
''' </summary>
Public Class MTMovePrint
    Implements IAnalyticable
#Region "Private fields"
    Private _Company As PrintUtils.CompanyRequisites
    Private _DocNum As String = String.Empty
    Private _DocDate As String = String.Empty
    Private _StorageExpense As StoragesRow
    Private _StorageIncome As StoragesRow
    Private _Mediator As String = String.Empty
    Private _Allower As String = String.Empty
    Private _ChiefAccountantFIO As String = String.Empty
    Private _SupBookN As String = String.Empty
    Private _SupBookPageN As String = String.Empty
    Private _SupBookRowN As String = String.Empty
    ''' <summary>
    ''' Combined book, page and line caption; it stays empty unless the constructor finds a
    ''' non-blank book number and a nonzero line.
    ''' </summary>
    Private _SupBookNPageNRowN As String = String.Empty

    Private _AnalyticGroup1Code As String = String.Empty
    Private _AnalyticGroup1Caption As String = String.Empty
    Private _AnalyticGroup2Code As String = String.Empty
    Private _AnalyticGroup2Caption As String = String.Empty
    Private _Comment As String = String.Empty
    ''' <summary>
    ''' Grand total shown on the print: the recomputed sale total when a selling price is used,
    ''' otherwise the document's own sum.
    ''' </summary>
    Private _Summ As Decimal = 0D
    ''' <summary>
    ''' Compacted rows whose Price and Summ hold the sale price when one is requested, otherwise the
    ''' cost.
    ''' </summary>
    Private _MTList As BindingList(Of PrintUtils.MTMoveGridRow)
    ''' <summary>
    ''' Compacted rows that keep cost Price/Summ and carry SalePrice/SaleSum alongside.
    ''' </summary>
    Private _MTListWithSalePrice As BindingList(Of MTMoveGridWithSalePriceRow)
    ''' <summary>
    ''' Per-source-row lists built before compaction; both are filled with the same rows in the same
    ''' order so the two tables stay aligned.
    ''' </summary>
    Private UnCompressedList As List(Of InnerMTMoveGridRow)
    Private UnCompressedListWithSalePrice As List(Of InnerMTMoveGridWithSalePriceRow)
#End Region
#Region "Public properties"
    Public Property Company As PrintUtils.CompanyRequisites
        Get
            Return _Company
        End Get
        Set(ByVal value As PrintUtils.CompanyRequisites)
            _Company = value
        End Set
    End Property
    Public Property DocNum As String
        Get
            Return _DocNum
        End Get
        Set(ByVal value As String)
            _DocNum = value
        End Set
    End Property

    Public Property DocDate As String
        Get
            Return _DocDate
        End Get
        Set(ByVal value As String)
            _DocDate = value
        End Set
    End Property

    Public Property StorageExpense As StoragesRow
        Get
            Return _StorageExpense
        End Get
        Set(ByVal value As StoragesRow)
            _StorageExpense = value
        End Set
    End Property
    Public Property StorageIncome As StoragesRow
        Get
            Return _StorageIncome
        End Get
        Set(ByVal value As StoragesRow)
            _StorageIncome = value
        End Set
    End Property

    Public Property Mediator As String
        Get
            Return _Mediator
        End Get
        Set(ByVal value As String)
            _Mediator = value
        End Set
    End Property

    Public Property Allower As String
        Get
            Return _Allower
        End Get
        Set(ByVal value As String)
            _Allower = value
        End Set
    End Property

    Public Property ChiefAccountantFIO As String
        Get
            Return _ChiefAccountantFIO
        End Get
        Set(ByVal value As String)
            _ChiefAccountantFIO = value
        End Set
    End Property

    Public Property SupBookN As String
        Get
            Return _SupBookN
        End Get
        Set(ByVal value As String)
            _SupBookN = value
        End Set
    End Property

    Public Property SupBookPageN As String
        Get
            Return _SupBookPageN
        End Get
        Set(ByVal value As String)
            _SupBookPageN = value
        End Set
    End Property

    Public Property SupBookRowN As String
        Get
            Return _SupBookRowN
        End Get
        Set(ByVal value As String)
            _SupBookRowN = value
        End Set
    End Property
    Public Property SupBookNPageNRowN As String
        Get
            Return _SupBookNPageNRowN
        End Get
        Set(ByVal value As String)
            _SupBookNPageNRowN = value
        End Set
    End Property

    Public Property AnalyticGroup1Code As String Implements IAnalyticable.AnalyticGroup1Code
        Get
            Return _AnalyticGroup1Code
        End Get
        Set(ByVal value As String)
            _AnalyticGroup1Code = value
        End Set
    End Property

    Public Property AnalyticGroup1Caption As String Implements IAnalyticable.AnalyticGroup1Caption
        Get
            Return _AnalyticGroup1Caption
        End Get
        Set(ByVal value As String)
            _AnalyticGroup1Caption = value
        End Set
    End Property

    Public Property AnalyticGroup2Code As String Implements IAnalyticable.AnalyticGroup2Code
        Get
            Return _AnalyticGroup2Code
        End Get
        Set(ByVal value As String)
            _AnalyticGroup2Code = value
        End Set
    End Property

    Public Property AnalyticGroup2Caption As String Implements IAnalyticable.AnalyticGroup2Caption
        Get
            Return _AnalyticGroup2Caption
        End Get
        Set(ByVal value As String)
            _AnalyticGroup2Caption = value
        End Set
    End Property
    Public Property Comment As String
        Get
            Return _Comment
        End Get
        Set(ByVal value As String)
            _Comment = value
        End Set
    End Property

    Public Property Summ As Decimal
        Get
            Return _Summ
        End Get
        Set(ByVal value As Decimal)
            _Summ = value
        End Set
    End Property
    Public Property MTList As BindingList(Of PrintUtils.MTMoveGridRow)
        Get
            Return _MTList
        End Get
        Set(value As BindingList(Of PrintUtils.MTMoveGridRow))
            _MTList = value
        End Set
    End Property

    Public Property MTListWithSalePrice As BindingList(Of MTMoveGridWithSalePriceRow)
        Get
            Return _MTListWithSalePrice
        End Get
        Set(value As BindingList(Of MTMoveGridWithSalePriceRow))
            _MTListWithSalePrice = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Internal row that adds the material id and source row id; Compact uses these to order and
    ''' group rows, and they are dropped from the public output.
    ''' </summary>
    Private Class InnerMTMoveGridRow
        Inherits PrintUtils.MTMoveGridRow
        ''' <summary>
        ''' Defaults to -1; the repricing loops also use -1 as their "no material yet" marker.
        ''' </summary>
        Public MTID As Integer = -1
        Public RowID As Integer
    End Class

    ''' <summary>
    ''' Internal row for the sale-price table that also carries the per-row sale price and sale sum
    ''' before compaction.
    ''' </summary>
    Private Class InnerMTMoveGridWithSalePriceRow
        Inherits InnerMTMoveGridRow

        Public SalePrice As Decimal = 0
        Public SaleSum As Decimal = 0
    End Class

    ''' <summary>
    ''' Public row type for the table that prints cost and selling figures side by side.
    ''' </summary>
    Public Class MTMoveGridWithSalePriceRow
        Inherits PrintUtils.MTMoveGridRow

        Private _SalePrice As Decimal = 0D
        Private _SaleSum As Decimal = 0D

        Public Property SalePrice As Decimal
            Get
                Return _SalePrice
            End Get
            Set(ByVal value As Decimal)
                _SalePrice = value
            End Set
        End Property
        Public Property SaleSum As Decimal
            Get
                Return _SaleSum
            End Get
            Set(ByVal value As Decimal)
                _SaleSum = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Reads header data from Doc, loads line items, optionally reprices them, compacts them and
    ''' computes Summ. BOS supplies the connection, caches, price lookup and company requisites.
    ''' </summary>
    Public Sub New(ByVal Doc As MTMove, ByVal BOS As BusinessObjectsServer)
        Dim _PrintWithSellingPrice As String
        Dim Item As StoragesRow
        Dim SalePrice As Decimal = 0D
        UnCompressedList = New List(Of InnerMTMoveGridRow)
        UnCompressedListWithSalePrice = New List(Of InnerMTMoveGridWithSalePriceRow)
        MTList = New BindingList(Of PrintUtils.MTMoveGridRow)
        MTListWithSalePrice = New BindingList(Of MTMoveGridWithSalePriceRow)
        ' Both storages start as empty rows so that the Code assignments below never hit Nothing.
        StorageExpense = New StoragesRow
        StorageIncome = New StoragesRow
        Company = New PrintUtils.CompanyRequisites(BOS)
        With Doc
            ' An unset date (Date.MinValue) leaves DocDate as an empty string instead of printing
            ' a minimum date.
            If .DocDate <> Date.MinValue Then DocDate = DateExtension.FormatDDMMYY(.DocDate)
            DocNum = .DocNum
            StorageExpense.Code = .StorageExpense.Trim
            Comment = .Comment.Trim
            AnalyticGroup1Code = .AnalyticGroup1
            AnalyticGroup2Code = .AnalyticGroup2
            AnalyticGroup1Caption = PrintUtils.Utils.GetAnalyticCaptionByCode(BOS, .AnalyticGroup1, True)
            AnalyticGroup2Caption = PrintUtils.Utils.GetAnalyticCaptionByCode(BOS, .AnalyticGroup2, False)
            ' The cached storage replaces the placeholder only when the lookup finds it; otherwise
            ' the print shows just the trimmed code.
            Item = BOS.Cache.Storages.GetStorageByCode(StorageExpense.Code, True)
            If Item IsNot Nothing Then StorageExpense = Item
            StorageIncome.Code = .StorageIncome.Trim
            Item = BOS.Cache.Storages.GetStorageByCode(StorageIncome.Code, True)
            If Item IsNot Nothing Then StorageIncome = Item
            Mediator = .Mediator
            Allower = .Allower
            ChiefAccountantFIO = .Chief
            SupBookN = .BookNum
            SupBookPageN = .BookPage.ToString
            SupBookRowN = .BookLine.ToString
            ' A non-blank value switches the repricing loops below into selling-price mode; the
            ' trimmed text only serves as the flag, and the lookup passes
            ' Doc.PrintWithSellingPrice itself.
            _PrintWithSellingPrice = .PrintWithSellingPrice.Trim
        End With

        Dim InnerMTMoveGridRowValue As InnerMTMoveGridRow
        Dim InnerMTMoveGridWithSalePriceRowValue As InnerMTMoveGridWithSalePriceRow

        ' Saved, non-draft documents are read from posted history rows; drafts, deleted documents
        ' and unsaved documents use the in-memory specification.
        If Doc.StoredInDb AndAlso Not Doc.IsDraftOrDeleted Then
            Using dCmd As New SqlClient.SqlCommand
                dCmd.Connection = BOS.Connection
                dCmd.CommandTimeout = BOS.ReportQueryTimeout
                ' Self-join on MTHI: each row of the document (fBASE = @ISN) is paired with the
                ' row of the same document whose fROWID is @MoveIncomeRowStep higher, and the
                ' paired row's account becomes INCOMEACC. Rows without such a partner are dropped
                ' by the inner join. Ordering by fTRANS fixes the sequence that the repricing
                ' loops rely on.
                dCmd.CommandText = " SELECT DISTINCT HI.fACC, HI.fQTY, HI.fCOSTSUMM, M.fMTID, M.fMTCODE " _
                & " , M.fCAPTION, M.fFULLCAPTION, Q.fBRIEF, Q.fFRACTION " _
                & " , HI1.fACC AS INCOMEACC, HI.fTRANS, HI.fROWID " _
                & " FROM MTHI AS HI " _
                & "   INNER JOIN MATERIALS AS M " _
                & "           ON (HI.fMTID = M.fMTID) " _
                & "   INNER JOIN QNTUNIT AS Q " _
                & "           ON (Q.fCODE = M.fUNIT) " _
                & "   INNER JOIN MTHI AS HI1 " _
                & "           ON (HI.fBASE=HI1.fBASE) " _
                & " WHERE HI.fBASE = @ISN AND HI1.fROWID=HI.fROWID + @MoveIncomeRowStep" _
                & " ORDER BY HI.fTRANS ASC "
                With dCmd
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = Doc.ISN
                    ' The offset between an outgoing row and its paired incoming row, as used by
                    ' the WHERE clause.
                    .Parameters.Add("@MoveIncomeRowStep", SqlDbType.Int).Value = 15000
                    Using dr As SqlClient.SqlDataReader = .ExecuteReader
                        With dr
                            Dim fACC, fINCOMEACC, fQTY, fCOSTSUMM As Integer
                            Dim fCAPTION, fFULLCAPTION, fMTCODE As Integer
                            Dim fMTID As Integer
                            Dim fBRIEF, fFRACTION, fROWID As Integer
                            ' Ordinals are resolved once, before the loop, so each row read uses
                            ' indexed access.
                            fACC = .GetOrdinal("fACC")
                            fINCOMEACC = .GetOrdinal("INCOMEACC")
                            fQTY = .GetOrdinal("fQTY")
                            fCOSTSUMM = .GetOrdinal("fCOSTSUMM")
                            fCAPTION = .GetOrdinal("fCAPTION")
                            fFULLCAPTION = .GetOrdinal("fFULLCAPTION")
                            fMTCODE = .GetOrdinal("fMTCODE")
                            fMTID = .GetOrdinal("fMTID")
                            fBRIEF = .GetOrdinal("fBRIEF")
                            fFRACTION = .GetOrdinal("fFRACTION")
                            fROWID = .GetOrdinal("fROWID")
                            Do While dr.Read
                                InnerMTMoveGridRowValue = New InnerMTMoveGridRow
                                With InnerMTMoveGridRowValue
                                    .RowID = dr.GetInt32(fROWID)
                                    .MTID = dr.GetInt32(fMTID)
                                    .ExpenseAcc = dr.GetString(fACC)
                                    .Name = dr.GetString(fCAPTION)
                                    ' A blank full caption falls back to the short name.
                                    .FullName = If(String.IsNullOrWhiteSpace(dr.GetString(fFULLCAPTION)), .Name, dr.GetString(fFULLCAPTION))
                                    .Code = dr.GetString(fMTCODE)
                                    ' Summ is RoundAs(2) of the stored cost sum; quantity
                                    ' precision depends on whether the unit allows fractions.
                                    .Summ = dr.GetDecimal(fCOSTSUMM).RoundAs(2)
                                    ' Fractional units keep RoundAs(4) quantities and whole units
                                    ' use RoundAs(0), so piece counts print without decimals.
                                    If dr.GetBoolean(fFRACTION) Then
                                        .Quantity = dr.GetDecimal(fQTY).RoundAs(4)
                                    Else
                                        .Quantity = dr.GetDecimal(fQTY).RoundAs(0)
                                    End If
                                    .UnitBrief = dr.GetString(fBRIEF)
                                    .IncomeAcc = dr.GetString(fINCOMEACC)
                                End With
                                UnCompressedList.Add(InnerMTMoveGridRowValue)
                                ' The same database row is built again as a sale-price row so that
                                ' both uncompressed lists hold identical entries at the same
                                ' index.
                                InnerMTMoveGridWithSalePriceRowValue = New InnerMTMoveGridWithSalePriceRow
                                With InnerMTMoveGridWithSalePriceRowValue
                                    .RowID = dr.GetInt32(fROWID)
                                    .MTID = dr.GetInt32(fMTID)
                                    .ExpenseAcc = dr.GetString(fACC)
                                    .Name = dr.GetString(fCAPTION)
                                    .FullName = If(String.IsNullOrWhiteSpace(dr.GetString(fFULLCAPTION)), .Name, dr.GetString(fFULLCAPTION))
                                    .Code = dr.GetString(fMTCODE)
                                    .Summ = dr.GetDecimal(fCOSTSUMM).RoundAs(2)
                                    If dr.GetBoolean(fFRACTION) Then
                                        .Quantity = dr.GetDecimal(fQTY).RoundAs(4)
                                    Else
                                        .Quantity = dr.GetDecimal(fQTY).RoundAs(0)
                                    End If
                                    ' Cost price is derived as Summ / Quantity only for nonzero
                                    ' quantity; a zero quantity leaves Price at its default.
                                    ' Example: Summ 10.00, Quantity 3 gives Price RoundAs(4) of
                                    ' 3.3333...
                                    If .Quantity <> 0 Then
                                        .Price = (.Summ / .Quantity).RoundAs(4)
                                    End If
                                    .UnitBrief = dr.GetString(fBRIEF)
                                    .IncomeAcc = dr.GetString(fINCOMEACC)
                                End With
                                UnCompressedListWithSalePrice.Add(InnerMTMoveGridWithSalePriceRowValue)
                            Loop
                        End With
                    End Using
                End With
            End Using
        Else
            ' Without selected parties each specification row becomes one uncompressed row with
            ' zero price and sum.
            If Doc.MTExpDocSelectedPartiesList.Count = 0 Then
                For Each Row As MTMove.MTMoveSpecificationRow In Doc.MTList
                    AddRowToLists(Row, BOS)
                Next
            Else
                For Each Row As MTMove.MTMoveSpecificationRow In Doc.MTList
                    ' Only parties attached to this grid row with a positive expense quantity
                    ' count; a row with none falls back to AddRowToLists.
                    Dim PartyRowsForDocRow As IEnumerable(Of Engines.MTEngine.PartyRow) =
                        From x In Doc.MTExpDocSelectedPartiesList
                        Where x.GridRow = Row.RowID AndAlso x.ExpQty > 0D
                    If PartyRowsForDocRow.Count = 0 Then AddRowToLists(Row, BOS) : Continue For
                    ' Each qualifying party becomes its own row, carrying that party's account,
                    ' quantity, cost and expense sum, so one specification row can split into
                    ' several printed rows.
                    For Each PartyRow As Engines.MTEngine.PartyRow In PartyRowsForDocRow ' For each party
                        InnerMTMoveGridRowValue = New InnerMTMoveGridRow
                        With InnerMTMoveGridRowValue
                            .MTID = Row.MTID
                            .RowID = Row.RowID
                            .ExpenseAcc = PartyRow.SyntAcc
                            .IncomeAcc = Row.IncomeSyntAcc
                            .Name = Row.MTName
                            ' FullName is filled only when the material is in the cache; otherwise
                            ' it stays unset for this row.
                            Dim Mat As Directories.MaterialsCacheRow = BOS.Cache.Materials.GetMaterialByID(.MTID, True)
                            If Mat IsNot Nothing Then
                                .FullName = If(String.IsNullOrWhiteSpace(Mat.FullCaption), Mat.Caption, Mat.FullCaption)
                            End If

                            .Code = Row.MTCode
                            .UnitBrief = Row.UnitBrief
                            .Quantity = PartyRow.ExpQty
                            .Price = PartyRow.Cost
                            .Summ = PartyRow.ExpSumma
                        End With
                        UnCompressedList.Add(InnerMTMoveGridRowValue)

                        InnerMTMoveGridWithSalePriceRowValue = New InnerMTMoveGridWithSalePriceRow
                        With InnerMTMoveGridWithSalePriceRowValue
                            .RowID = Row.RowID
                            .MTID = Row.MTID
                            .ExpenseAcc = PartyRow.SyntAcc
                            .IncomeAcc = Row.IncomeSyntAcc
                            .Name = Row.MTName
                            Dim Mat As Directories.MaterialsCacheRow = BOS.Cache.Materials.GetMaterialByID(.MTID, True)
                            If Mat IsNot Nothing Then
                                .FullName = If(String.IsNullOrWhiteSpace(Mat.FullCaption), Mat.Caption, Mat.FullCaption)
                            End If
                            .Code = Row.MTCode
                            .UnitBrief = Row.UnitBrief
                            .Quantity = PartyRow.ExpQty
                            .Price = PartyRow.Cost
                            .Summ = PartyRow.ExpSumma
                        End With
                        UnCompressedListWithSalePrice.Add(InnerMTMoveGridWithSalePriceRowValue)
                    Next 'In Doc.MTExpDocSelectedPartiesList
                Next 'In Doc.MTList
            End If
        End If
        ' saveValue holds the material id of the current run of consecutive rows, so the price
        ' lookup happens once per run rather than once per row.
        Dim saveValue As Integer = -1
        Dim _SummWithSalePrice As Decimal = 0D
        Dim _QuantityWithSalePrice As Decimal = 0D
        'fill price and Summ
        For i As Integer = 0 To UnCompressedList.Count - 1
            With UnCompressedList(i)
                ' Selling-price mode overwrites the cost Price and Summ in this list with sale
                ' figures; without it, Price is recomputed from Summ and Quantity.
                If Not String.IsNullOrWhiteSpace(_PrintWithSellingPrice) Then
                    If saveValue <> .MTID Then
                        ' Runs are detected by adjacency only, so the same MTID appearing in
                        ' separate runs triggers a fresh lookup for each run.
                        SalePrice = BOS.CS.GetItemPriceByDate(Doc.DocDate, InvoiceRowType.Materials, Doc.PrintWithSellingPrice, BOS.NCC, .MTID)
                    End If
                    .Price = SalePrice.RoundAs(4)
                    ' Each row's sum uses the rounded price, so small rounding gaps build up over
                    ' a run of rows.
                    .Summ = (.Price * .Quantity).RoundAs(2)
                    _QuantityWithSalePrice += .Quantity
                    _SummWithSalePrice += .Summ
                    ' On the last row of a run, the gap between Quantity × unrounded price and the
                    ' sum of the rounded row sums is added to that row. Example: price 0.3333 and
                    ' three rows of quantity 1 give row sums 0.33 each (0.99); the gap 0.9999 −
                    ' 0.99 = 0.0099 is added, so the last row holds 0.3399 and the run totals
                    ' 0.9999.
                    If i = UnCompressedList.Count - 1 OrElse
                        UnCompressedList(i + 1).MTID <> .MTID Then
                        .Summ += _QuantityWithSalePrice * SalePrice - _SummWithSalePrice
                        saveValue = -1
                        _QuantityWithSalePrice = 0D
                        _SummWithSalePrice = 0D
                    End If
                    saveValue = .MTID
                Else
                    ' Rows from AddRowToLists have Summ zero, so their Price comes out zero here.
                    If .Quantity <> 0 Then
                        .Price = ((.Summ) / .Quantity).RoundAs(4)
                    End If
                End If
            End With
        Next
        ' The run state is reset so the second pass starts fresh.
        saveValue = -1
        _SummWithSalePrice = 0D
        _QuantityWithSalePrice = 0D
        ' Same run-based repricing, but it writes SalePrice/SaleSum and leaves the cost Price and
        ' Summ of this list untouched; without a selling price this loop changes nothing.
        For i As Integer = 0 To UnCompressedListWithSalePrice.Count - 1
            With UnCompressedListWithSalePrice(i)
                If Not String.IsNullOrWhiteSpace(_PrintWithSellingPrice) Then
                    If saveValue <> .MTID Then
                        SalePrice = BOS.CS.GetItemPriceByDate(Doc.DocDate, InvoiceRowType.Materials, Doc.PrintWithSellingPrice, BOS.NCC, .MTID)
                    End If
                    .SalePrice = SalePrice.RoundAs(4)
                    .SaleSum = (.SalePrice * .Quantity).RoundAs(2)
                    _QuantityWithSalePrice += .Quantity
                    _SummWithSalePrice += .SaleSum
                    If i = UnCompressedListWithSalePrice.Count - 1 OrElse
                       UnCompressedListWithSalePrice(i + 1).MTID <> .MTID Then
                        .SaleSum += _QuantityWithSalePrice * SalePrice - _SummWithSalePrice
                        saveValue = -1
                        _QuantityWithSalePrice = 0D
                        _SummWithSalePrice = 0D
                    End If
                    saveValue = .MTID
                End If
            End With
        Next
        ' Compaction merges rows with the same material, price and accounts before they reach the
        ' bound lists.
        For Each Row As PrintUtils.MTMoveGridRow In Compact(UnCompressedList)
            MTList.Add(Row)
        Next
        For Each Row As MTMoveGridWithSalePriceRow In Compact(UnCompressedListWithSalePrice)
            MTListWithSalePrice.Add(Row)
        Next
        If Trim(Doc.BookNum) <> String.Empty AndAlso Doc.BookLine <> Nothing Then SupBookNPageNRowN = QuataVik.Core.Resources.SupBookN & " " & Doc.BookNum & " " & IIf(Doc.BookPage <> Nothing, QuataVik.Core.Resources.Page & " " & CStr(Doc.BookPage) & " ", String.Empty).ToString & QuataVik.Core.Resources.Line & " " & CStr(Doc.BookLine)
        If Not String.IsNullOrWhiteSpace(_PrintWithSellingPrice) Then
            ' In selling-price mode the total is the sum of the repriced compacted rows, and their
            ' last-row corrections keep it aligned with Quantity × price per run.
            Summ = MTList.Sum(Function(row As PrintUtils.MTMoveGridRow) row.Summ).RoundAs(2)
        Else
            Summ = Doc.Summ
        End If
    End Sub

    ''' <summary>
    ''' Adds one specification row to both uncompressed lists with zero price and sum; the expense
    ''' account comes from the material cache, so it stays unset when the material is not cached.
    ''' </summary>
    Private Sub AddRowToLists(Row As MTMove.MTMoveSpecificationRow, BOS As BusinessObjectsServer)
        Dim Mat As Directories.MaterialsCacheRow = Nothing
        Dim InnerMTMoveGridRowValue As New InnerMTMoveGridRow
        With InnerMTMoveGridRowValue
            .MTID = Row.MTID
            .RowID = Row.RowID
            Mat = BOS.Cache.Materials.GetMaterialByID(.MTID, True)
            If Mat IsNot Nothing Then
                .ExpenseAcc = Mat.SyntAcc
                .FullName = If(String.IsNullOrWhiteSpace(Mat.FullCaption), Mat.Caption, Mat.FullCaption)
            End If
            .IncomeAcc = Row.IncomeSyntAcc
            .Name = Row.MTName
            .Code = Row.MTCode
            .Quantity = Row.Quantity
            .UnitBrief = Row.UnitBrief
            .Price = Decimal.Zero
            .Summ = Decimal.Zero
        End With
        UnCompressedList.Add(InnerMTMoveGridRowValue)

        Dim InnerMTMoveGridWithSalePriceRowValue As New InnerMTMoveGridWithSalePriceRow
        With InnerMTMoveGridWithSalePriceRowValue
            .RowID = Row.RowID
            .MTID = Row.MTID
            If Mat IsNot Nothing Then
                .ExpenseAcc = Mat.SyntAcc
                .FullName = If(String.IsNullOrWhiteSpace(Mat.FullCaption), Mat.Caption, Mat.FullCaption)
            End If
            .IncomeAcc = Row.IncomeSyntAcc
            .Name = Row.MTName
            .Code = Row.MTCode
            .UnitBrief = Row.UnitBrief
            .Quantity = Row.Quantity
            .Price = Decimal.Zero
            .Summ = Decimal.Zero
        End With
        UnCompressedListWithSalePrice.Add(InnerMTMoveGridWithSalePriceRowValue)
    End Sub

    ''' <summary>
    ''' Orders rows by RowID and groups them by material, price, income account and expense account.
    ''' Each group yields one row whose descriptive fields come from the row that appears first in
    ''' that group. Its Quantity and Summ are the group totals. Example: rows (qty 4, sum 10) and
    ''' (qty 6, sum 15) at price 2.5 become one row with qty 10 and sum 25.
    ''' </summary>
    Private Function Compact(ByVal ListToCompact As List(Of InnerMTMoveGridRow)) As List(Of PrintUtils.MTMoveGridRow)
        Dim _CompactList As New List(Of PrintUtils.MTMoveGridRow)
        If Not IsNothing(ListToCompact) AndAlso ListToCompact.Count > 0 Then
            ' Groups follow the order in which their keys first appear after the RowID sort, so
            ' the printed line order follows the document's row order.
            For Each Dimension In (From Row In ListToCompact.OrderBy(Function(Row) Row.RowID)
                Group By ItemID = Row.MTID, Price = Row.Price, IncomeAcc = Row.IncomeAcc, ExpenseAcc = Row.ExpenseAcc
                Into GroupRow = Group)
                Dim _ResultRow As New PrintUtils.MTMoveGridRow
                Dim TempQuantity As Decimal = 0D
                Dim TempSum As Decimal = 0D
                For Each Row In Dimension.GroupRow
                    With _ResultRow
                        ' Descriptive fields are copied while the running totals are still zero,
                        ' so a leading row with zero quantity and zero sum is overwritten by the
                        ' next row.
                        If TempQuantity + TempSum = 0 Then
                            .Code = Row.Code
                            .FullName = Row.FullName
                            .Name = Row.Name
                            .Price = Row.Price
                            .UnitBrief = Row.UnitBrief
                            .Quantity = Row.Quantity
                            .Summ = Row.Summ
                            .ExpenseAcc = Row.ExpenseAcc
                            .IncomeAcc = Row.IncomeAcc
                        End If
                        TempQuantity += Row.Quantity
                        TempSum += Row.Summ
                    End With
                Next
                ' Totals replace the quantity and sum copied from the first row.
                _ResultRow.Quantity = TempQuantity
                _ResultRow.Summ = TempSum
                _CompactList.Add(_ResultRow)
            Next
        End If
        ' An empty or Nothing input returns an empty list, not Nothing.
        Compact = _CompactList
    End Function

    ''' <summary>
    ''' Same compaction for the sale-price table; SalePrice is also part of the key, and SaleSum is
    ''' summed alongside Quantity and Summ.
    ''' </summary>
    Private Function Compact(ByVal ListToCompact As List(Of InnerMTMoveGridWithSalePriceRow)) As List(Of MTMoveGridWithSalePriceRow)
        Dim _CompactListWithSalePrice As New List(Of MTMoveGridWithSalePriceRow)
        If Not IsNothing(ListToCompact) AndAlso ListToCompact.Count > 0 Then
            For Each Dimension In (From Row In ListToCompact.OrderBy(Function(Row) Row.RowID)
                Group By ItemID = Row.MTID, Price = Row.Price, IncomeAcc = Row.IncomeAcc, ExpenseAcc = Row.ExpenseAcc, SalePrice = Row.SalePrice
                    Into GroupRow = Group)
                Dim _ResultRow As New MTMoveGridWithSalePriceRow
                Dim TempQuantity As Decimal = 0D
                Dim TempSum As Decimal = 0D
                Dim TempSaleSum As Decimal = 0D

                For Each Row In Dimension.GroupRow
                    With _ResultRow
                        If TempQuantity + TempSum = 0 Then
                            .Code = Row.Code
                            .FullName = Row.FullName
                            .Name = Row.Name
                            .Price = Row.Price
                            .SalePrice = Row.SalePrice
                            .UnitBrief = Row.UnitBrief
                            .Quantity = Row.Quantity
                            .Summ = Row.Summ
                            .ExpenseAcc = Row.ExpenseAcc
                            .IncomeAcc = Row.IncomeAcc

                        End If
                        TempQuantity += Row.Quantity
                        TempSum += Row.Summ
                        TempSaleSum += Row.SaleSum
                    End With
                Next
                _ResultRow.Quantity = TempQuantity
                _ResultRow.Summ = TempSum
                ' The summed SaleSum includes the run-end correction from the constructor, so
                ' compacted sale totals match the repriced rows.
                _ResultRow.SaleSum = TempSaleSum
                _CompactListWithSalePrice.Add(_ResultRow)
            Next
        End If
        Compact = _CompactListWithSalePrice
    End Function
End Class
