' Builds a printable view of a material move document: header fields, the receiving and sending
' departments with their responsible persons, and a numbered list of material lines with quantity,
' price and sum totals. The constructor first resolves captions through the cache of the business
' objects server. It then fills a private uncompressed list, either from posted store rows read
' with SQL or from the document's own specification and selected parties. Compact merges that list
' into QWList by material and price, and the totals are summed from the merged rows.
Imports System
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects.PrintUtils.Utils
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.PrintUtils
Imports QuataVik.Accountant.BusinessObjects.Directories


Public Class QWMovePrint
    Implements IAnalyticable

    ''' <summary>
    ''' Working row that keeps the material ID and the source grid row ID next to the printed
    ''' fields, so rows can be matched to parties and merged by Compact; only plain QWMoveGridRow
    ''' values reach QWList.
    ''' </summary>
    Public Class InnerMoveGridRow
        Inherits QWMoveGridRow
        Public MTID As Integer
        Public RowID As Integer

        Public Sub New()
            ' -1 marks a row whose material was never set; every path in this class overwrites it.
            MTID = -1
        End Sub
    End Class

    Public Property DocNum As String = String.Empty
    Public Property DocDate As String = String.Empty
    Public Property Company As CompanyRequisites
    Public Property TotalSumm As Decimal = Decimal.Zero
    Public Property TotalQty As Decimal = Decimal.Zero
    Public Property Comment As String = String.Empty
    Public Property AnalyticGroup1Code As String = String.Empty Implements IAnalyticable.AnalyticGroup1Code
    Public Property AnalyticGroup1Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup1Caption
    Public Property AnalyticGroup2Code As String = String.Empty Implements IAnalyticable.AnalyticGroup2Code
    Public Property AnalyticGroup2Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup2Caption
    Public Property DepartmentIn As Department
    Public Property DepartmentOut As Department
    ''' <summary>
    ''' Final numbered rows for the print template; they are filled only by the constructor, from
    ''' Compact's result.
    ''' </summary>
    Public Property QWList As New BindingList(Of QWMoveGridRow)
    ''' <summary>
    ''' Lines before merging; one grid row may appear here several times when it was split over
    ''' parties.
    ''' </summary>
    Private UnCompressedList As New List(Of InnerMoveGridRow)

    Public Sub New(Doc As QWMove, BOS As BusinessObjectsServer)
        Dim Empl As EmployeesCacheRow = Nothing
        ' Codes are trimmed here; captions and responsible person data are filled in below from
        ' the cache.
        DepartmentIn = New Department() With {.Code = Doc.DepartmentIn.Trim(), .PersonInChargeCode = Doc.ResponsePersonInCode.Trim()}
        DepartmentOut = New Department() With {.Code = Doc.DepartmentOut.Trim(), .PersonInChargeCode = Doc.ResponsePersonOutCode.Trim()}
        Dim Research As InnerMoveGridRow

        With Doc
            Me.DocNum = .DocNum
            Me.Comment = .Comment.Trim()
            Me.AnalyticGroup1Code = .AnalyticGroup1
            Me.AnalyticGroup2Code = .AnalyticGroup2
            Me.AnalyticGroup1Caption = Utils.GetAnalyticCaptionByCode(BOS, .AnalyticGroup1, True)
            Me.AnalyticGroup2Caption = Utils.GetAnalyticCaptionByCode(BOS, .AnalyticGroup2, False)
            ' The date stays an empty string when the document carries no date.
            If .DocDate <> Nothing Then Me.DocDate = .DocDate.FormatDDMMYY

            Me.Company = New CompanyRequisites(BOS)

            'Get Department In (Request owner department)
            Dim DepartmentCacheRow As FADepartmentsCacheRow = BOS.Cache.FADepartments.GetFADepartmentByCode(.DepartmentIn, True, True)
            ' The caption stays unset when the cache has no department with this code.
            If Not DepartmentCacheRow Is Nothing Then DepartmentIn.Caption = DepartmentCacheRow.Caption  'Name of Department
            If Not String.IsNullOrWhiteSpace(.ResponsePersonInCode) Then   'Name of Response person (Department head)
                ' -1 means no employee ID is stored, so the person is looked up by code; otherwise
                ' the ID lookup is used even when a code is also present.
                If .EmplIDRespIn = -1 Then
                    Empl = BOS.Cache.Employees.GetEmployeeByCode(.ResponsePersonInCode, True)
                Else
                    Empl = BOS.Cache.Employees.GetEmployeeByID(.EmplIDRespIn, True)
                End If
                ' Caption and post stay unset when the cache has no such employee.
                If Not Empl Is Nothing Then
                    Me.DepartmentIn.PersonInChargeCaption = Empl.Caption
                    Me.DepartmentIn.PersionInChargePost = Empl.Position
                End If
            End If

            'Get Department Out (where request order send)
            DepartmentCacheRow = BOS.Cache.FADepartments.GetFADepartmentByCode(.DepartmentOut, True, True)
            If Not DepartmentCacheRow Is Nothing Then Me.DepartmentOut.Caption = DepartmentCacheRow.Caption  'Name of Department
            If Not String.IsNullOrWhiteSpace(.ResponsePersonOutCode) Then
                ' Same rule as on the receiving side: -1 selects the lookup by code.
                If .EmplIDRespOut = -1 Then
                    Empl = BOS.Cache.Employees.GetEmployeeByCode(.ResponsePersonOutCode, True)
                Else
                    Empl = BOS.Cache.Employees.GetEmployeeByID(.EmplIDRespOut, True)
                End If
                If Not Empl Is Nothing Then
                    Me.DepartmentOut.PersonInChargeCaption = Empl.Caption
                    Me.DepartmentOut.PersionInChargePost = Empl.Position
                End If
            End If
        End With

        ' Only a document that is stored and neither draft nor deleted has store rows to read;
        ' every other case builds lines from the in-memory document.
        If Doc.StoredInDb AndAlso (Not Doc.IsDraftOrDeleted) Then
            'Expense from Store located in database
            Dim OrdQty, OrdSumm, OrdCaption, OrdFullCaption, OrdCode, OrdBrief, OrdFraction, OrdRowID, OrdMTID As Integer
            Using Cmd As New SqlCommand
                Cmd.Connection = BOS.Connection
                Cmd.CommandTimeout = BOS.ReportQueryTimeout
                ' Reads this document's store history rows with fDBCR = 1, joined to material and
                ' unit data; fTRANS ordering only sets the list order before Compact reorders the
                ' rows by RowID.
                Cmd.CommandText = " SELECT  QHI.fCOSTSUMM, QHI.fQTY, M.fMTCODE, M.fCAPTION  , M.fFULLCAPTION, Q.fBRIEF, Q.fFRACTION  , QHI.fTRANS, QHI.fROWID, QHI.fMTID  FROM QWHI AS QHI       INNER JOIN MATERIALS AS M ON (M.fMTID=QHI.fMTID)        INNER JOIN QNTUNIT AS Q ON (Q.fCODE=M.fUNIT)  WHERE QHI.fBASE=@ISN AND QHI.fDBCR = 1  ORDER BY QHI.fTRANS ASC "
                With Cmd
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = Doc.ISN
                    Using Reader As SqlDataReader = .ExecuteReader()
                        With Reader
                            ' Ordinals are resolved once before the loop so each row is read by
                            ' index.
                            OrdCaption = .GetOrdinal("fCAPTION")
                            OrdFullCaption = .GetOrdinal("fFULLCAPTION")
                            OrdCode = .GetOrdinal("fMTCODE")
                            OrdQty = .GetOrdinal("fQTY")
                            OrdSumm = .GetOrdinal("fCOSTSUMM")
                            OrdBrief = .GetOrdinal("fBRIEF")
                            OrdFraction = .GetOrdinal("fFRACTION")
                            OrdRowID = .GetOrdinal("fROWID")
                            OrdMTID = .GetOrdinal("fMTID")
                        End With
                        While Reader.Read()
                            Research = New InnerMoveGridRow
                            With Research
                                .MTID = Reader.GetInt32(OrdMTID)
                                .RowID = Reader.GetInt32(OrdRowID)
                                .Name = Reader.GetString(OrdCaption)
                                ' Falls back to the short caption when the full caption is blank.
                                .FullName = If(String.IsNullOrWhiteSpace(Reader.GetString(OrdFullCaption)), .Name, Reader.GetString(OrdFullCaption))
                                .Code = Reader.GetString(OrdCode)
                                .Summ = Reader.GetDecimal(OrdSumm).RoundAs(2)
                                ' fFRACTION marks units that allow fractional amounts: those keep
                                ' four decimals, others are rounded to whole units.
                                If Reader.GetBoolean(OrdFraction) Then
                                    .Quantity = Reader.GetDecimal(OrdQty).RoundAs(4)
                                Else
                                    .Quantity = Reader.GetDecimal(OrdQty).RoundAs(0)
                                End If

                                ' Price is derived from cost, e.g. Summ 100.00 over Quantity 3
                                ' gives 33.3333; a zero quantity leaves Price unset instead of
                                ' dividing by zero.
                                If .Quantity <> 0 Then
                                    .Price = (.Summ / .Quantity).RoundAs(4)
                                End If

                                .UnitBrief = Reader.GetString(OrdBrief)
                            End With
                            UnCompressedList.Add(Research)
                        End While
                    End Using
                End With
            End Using
        Else
            'New Doc or Changed
            If Doc.QWExpDocSelectedPartiesList.Count = 0 Then
                '[1] Case of new doc filled without automizing means document not calculated 
                '1) use source list to prepare uncompressed research list
                For Each Row As QWMove.QWMoveSpecificationRow In Doc.QWList
                    ' Uncalculated document: each specification row is copied with zero price and
                    ' sum.
                    AddRowToList(Row, BOS)
                Next
            Else
                '[2] Case Document automized and saved or calculated
                '1) Loop through original list and look for filled parties in SelectedPartyList
                '2) If found then at this moment each ROW could be more than 1 in UnCompressedCollection. 
                '3) If not found then duplicate original row to UnCompressedCollection
                For Each Row As QWMove.QWMoveSpecificationRow In Doc.QWList
                    ' Parties with zero expense quantity are ignored, so a row whose parties all
                    ' expense nothing falls back to the plain copy.
                    Dim PartiesRows = Doc.QWExpDocSelectedPartiesList.Where(Function(x) x.GridRow = Row.RowID AndAlso x.ExpQty > 0)
                    If PartiesRows.Count = 0 Then
                        '1) Filled using automation when there is no any Zero parties in grid row
                        '2) Filled materials where zero party exists in DB or when automation coul not fill in row enough...
                        AddRowToList(Row, BOS)
                    Else
                        '1) The case when automation used and grid row filled with Zero party and normal parties
                        For Each [Party] As Engines.MTEngine.PartyRow In PartiesRows
                            ' One output row per party: quantity, cost and sum come from the
                            ' party, and descriptive fields come from the specification row and
                            ' the materials cache.
                            Research = New InnerMoveGridRow
                            With Research
                                .MTID = Row.MTID : .RowID = Row.RowID : .Name = Row.MTName
                                Dim Rowww As MaterialsCacheRow = BOS.Cache.Materials.GetMaterialByID(.MTID, True)
                                If Not Rowww Is Nothing Then
                                    .FullName = If(String.IsNullOrWhiteSpace(Rowww.FullCaption), Rowww.Caption, Rowww.FullCaption)
                                End If
                                .Code = Row.MTCode
                                .UnitBrief = Row.UnitBrief
                                .Quantity = [Party].ExpQty
                                .Price = [Party].Cost
                                .Summ = Party.ExpSumma
                            End With
                            UnCompressedList.Add(Research)
                        Next
                    End If
                Next

            End If
        End If

        'MT DOC Should be compacetd and extended to print template
        For Each R As QWMoveGridRow In Me.Compact(Me.UnCompressedList)
            QWList.Add(R)
        Next


        ' Totals are taken from the merged rows; merging only adds values together, so before
        ' rounding they equal the sums over the uncompressed list.
        TotalSumm = QWList.Sum(Function(ByVal row As QWMoveGridRow) row.Summ).RoundAs(2)
        TotalQty = QWList.Sum(Function(ByVal row As QWMoveGridRow) row.Quantity).RoundAs(4)
    End Sub

    ''' <summary>
    ''' Copies a specification row without cost data. Price and Summ are zero, so all such lines of
    ''' one material share price 0, and Compact merges them into one line with the summed quantity.
    ''' </summary>
    Private Sub AddRowToList(Row As QWMove.QWMoveSpecificationRow, BOS As BusinessObjectsServer)
        Dim Mt As MaterialsCacheRow = Nothing
        Dim Research As New InnerMoveGridRow
        With Research
            .MTID = Row.MTID : .RowID = Row.RowID
            Mt = BOS.Cache.Materials.GetMaterialByID(.MTID, True)
            If Not Mt Is Nothing Then
                .FullName = If(String.IsNullOrWhiteSpace(Mt.FullCaption), Mt.Caption, Mt.FullCaption)
            End If
            .Name = Row.MTName : .Code = Row.MTCode
            .Quantity = Row.Quantity : .UnitBrief = Row.UnitBrief
            .Price = 0.00
            .Summ = 0.00
        End With
        UnCompressedList.Add(Research)
    End Sub
    Private Function Compact(ListToCompact As List(Of InnerMoveGridRow)) As List(Of QWMoveGridRow)
        Dim Result As New List(Of QWMoveGridRow)
        Dim Counter As Integer = 1
        If Not IsNothing(ListToCompact) AndAlso ListToCompact.Count > 0 Then
            Dim Groups = From Row In ListToCompact
                         Order By Row.RowID
                         Group By ItemID = Row.MTID, Price = Row.Price Into GroupRow = Group
            For Each Glm In Groups
                Dim Row As New QWMoveGridRow
                Dim Qty As Decimal = 0.0000
                Dim Summ As Decimal = 0.00
                For Each R As InnerMoveGridRow In Glm.GroupRow
                    With Row
                        ' Descriptive fields are copied while the running Qty + Summ is still
                        ' zero, which normally means from the first row of the group only.
                        If Qty + Summ = 0 Then
                            .RowNumber = Row.RowNumber : .Code = R.Code : .FullName = R.FullName : .Name = R.Name
                            .Price = R.Price : .UnitBrief = R.UnitBrief : .Quantity = R.Quantity : .Summ = R.Summ
                        End If
                        Qty = Qty + R.Quantity : Summ = Summ + R.Summ
                    End With
                Next
                ' The accumulated totals replace the copied first-row values, and RowNumber is the
                ' 1-based position of the group in print order.
                Row.Quantity = Qty : Row.Summ = Summ : Row.RowNumber = Counter : Result.Add(Row) : Counter = Counter + 1
            Next
        End If

        Return Result
    End Function
End Class
