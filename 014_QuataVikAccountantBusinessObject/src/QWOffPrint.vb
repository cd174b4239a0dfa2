' Turns a QWOff document into a print model, and does the same for a ReceivedService document.
' QWOffPrint copies header fields, resolves captions through BOS caches and builds a list of line
' rows. Those rows come from a SQL query when the document is stored and not draft or deleted.
' Otherwise they come from the document's own rows and any selected parties. The rows collect in
' UnCompressedList, Compact merges them into QWList, and the totals are summed from QWList.
' ReceivedServicePrint lets EntriesPrint build its base and then fills supplier and analytic
' fields.
Imports System.Collections.Generic
Imports System.Linq
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.PrintUtils
Imports System.Data
Imports System.Data.SqlClient
''' <summary>
''' All state is filled once in the constructor, and the properties are then read for printing.
''' </summary>
Public Class QWOffPrint
    Implements IAnalyticable
    ''' <summary>
    ''' Working row for the uncompressed list; Compact groups these rows on MTID.
    ''' </summary>
    Public Class InnerOffGridRow
        Inherits QWOffGridRow
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Stays -1 until a source row sets it.
        ''' </summary>
        Public MTID As Integer = -1
        Public RowID As Integer

    End Class
	
    'Title
	Public Property DocNum As String = String.Empty
    Public Property DocDate As String = String.Empty
    Public Property Company As CompanyRequisites
    
    'Footer
    Public Property TotalSumm As Decimal = 0
    Public Property TotalQty As Decimal = 0
    ''' <summary>
    ''' Spells TotalSumm in words by passing the Dram and Luma resource strings to STOC, so it
    ''' reflects TotalSumm as set at the end of the constructor.
    ''' </summary>
    Public ReadOnly Property SumInWordsAMD As String
        Get
            Return Core.DecimalExtension.STOC(TotalSumm,
                                                  Resources.Resources.Dram,
                                                  Resources.Resources.Luma, True, True)
        End Get
    End Property

    ''' <summary>
    ''' Same STOC call as SumInWordsAMD except that the final argument is False.
    ''' </summary>
    Public ReadOnly Property SumInWordsAMD_En As String
        Get
            Return Core.DecimalExtension.STOC(TotalSumm,
                                                  Resources.Resources.Dram,
                                                  Resources.Resources.Luma, True, False)
        End Get
    End Property

    Public Property Comment As String = String.Empty
    Public Property PersonInChargeCaption As String = String.Empty
    Public Property PersonInChargeCode As String = String.Empty
    Public Property Department As String = String.Empty

    Public Property AnalyticGroup1Code As String = String.Empty Implements IAnalyticable.AnalyticGroup1Code
    Public Property AnalyticGroup1Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup1Caption
    Public Property AnalyticGroup2Code As String = String.Empty Implements IAnalyticable.AnalyticGroup2Code
    Public Property AnalyticGroup2Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup2Caption

    ''' <summary>
    ''' Filled by the constructor and AddRowToList, then read once by Compact; its rows never reach
    ''' QWList directly.
    ''' </summary>
    Private UnCompressedList As New List(Of InnerOffGridRow)
	
    'Grid
    Public Property QWList As New ComponentModel.BindingList(Of QWOffGridRow)

   
    Public Sub New(Doc As QWOff, BOS As BusinessObjectsServer)
        Dim NewRow As InnerOffGridRow

        With Doc
            Me.DocNum = .DocNum
            Me.Comment = .Comment.Trim
            Me.AnalyticGroup1Code = .AnalyticGroup1
            Me.AnalyticGroup2Code = .AnalyticGroup2
            Me.AnalyticGroup1Caption = Utils.GetAnalyticCaptionByCode(BOS, .AnalyticGroup1, True)
            Me.AnalyticGroup2Caption = Utils.GetAnalyticCaptionByCode(BOS, .AnalyticGroup2, False)
            ' A MinValue date leaves DocDate empty rather than printing a placeholder date.
            If .DocDate <> Date.MinValue Then
                Me.DocDate = .DocDate.FormatDDMMYY
            End If

            PersonInChargeCode = .ResponsePersonCode
            Dim DR As Directories.FADepartmentsCacheRow = BOS.Cache.FADepartments.GetFADepartmentByCode(.Department, True, True)
            If DR IsNot Nothing Then
                Me.Department = DR.Caption
            End If
            If Not String.IsNullOrWhiteSpace(.ResponsePersonCode) Then
                Dim EMRow As Directories.EmployeesCacheRow = Nothing
                ' An EmplIDRespIn of -1 means no stored ID, so the employee is found by code
                ' instead; a blank code skips the lookup and leaves the caption empty.
                If .EmplIDRespIn = -1 Then
                    EMRow = BOS.Cache.Employees.GetEmployeeByCode(.ResponsePersonCode, True)
                Else
                    EMRow = BOS.Cache.Employees.GetEmployeeByID(.EmplIDRespIn, True)
                End If
                If EMRow IsNot Nothing Then
                    Me.PersonInChargeCaption = EMRow.Caption
                End If
            End If
            Me.Company = New CompanyRequisites(BOS)


            ' Posted documents read their lines, with cost sums and party dates, from the database
            ' instead of the in-memory rows.
            If Doc.StoredInDb AndAlso Not Doc.IsDraftOrDeleted Then

                Using Cmd As New SqlClient.SqlCommand

                    Cmd.Connection = BOS.Connection()
                    Cmd.CommandTimeout = BOS.ReportQueryTimeout
                    Cmd.CommandText = " SELECT HI.fQTY, HI.fCOSTSUMM, M.fMTCODE, P.fDATE " &
                                      " , M.fCAPTION, M.fFULLCAPTION, Q.fBRIEF, Q.fFRACTION " &
                                      " , HI.fTRANS, HI.fMTID, HI.fROWID " &
                                      " FROM QWHI AS HI " &
                                      "    JOIN QWPARTIES AS P ON (HI.fPARTYBASE = P.fPARTYBASE AND HI.fPARTYROW=P.fPARTYROW) " &
                                      "    JOIN MATERIALS AS M ON HI.fMTID = M.fMTID " &
                                      "    JOIN QNTUNIT AS Q ON Q.fCODE = M.fUNIT " &
                        " WHERE HI.fBASE = @ISN " &
                        " ORDER BY HI.fTRANS ASC "


                    ' The document's ISN is bound as a uniqueidentifier parameter, and rows come
                    ' back in fTRANS order.
                    Cmd.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = Doc.ISN

                    Using DataReader As SqlDataReader = Cmd.ExecuteReader()

                    With DataReader

                        ' Column ordinals are looked up once before the loop rather than on every
                        ' row.
                        Dim OrdinalfCAPTION As Integer = .GetOrdinal("fCAPTION")
                        Dim OrdinalfFULLCAPTION As Integer = .GetOrdinal("fFULLCAPTION")
                        Dim OrdinalfMTCODE As Integer = .GetOrdinal("fMTCODE")
                        Dim OrdinalfQTY As Integer = .GetOrdinal("fQTY")
                        Dim OrdinalfCOSTSUMM As Integer = .GetOrdinal("fCOSTSUMM")
                        Dim OrdinalfBRIEF As Integer = .GetOrdinal("fBRIEF")
                        Dim OrdinalfFRACTION As Integer = .GetOrdinal("fFRACTION")
                        Dim OrdinalfDATE As Integer = .GetOrdinal("fDATE")
                        Dim OrdinalfROWID As Integer = .GetOrdinal("fROWID")
                        Dim OrdinalfMTID As Integer = .GetOrdinal("fMTID")

                        While DataReader.Read
                            NewRow = New InnerOffGridRow

                            With NewRow
                                .MTID = DataReader.GetInt32(OrdinalfMTID)
                                .RowID = DataReader.GetInt32(OrdinalfROWID)
                                .Name = DataReader.GetString(OrdinalfCAPTION)
                                ' An empty or whitespace full caption falls back to the short
                                ' caption.
                                .FullName = If(String.IsNullOrWhiteSpace(DataReader.GetString(OrdinalfFULLCAPTION)), .Name, DataReader.GetString(OrdinalfFULLCAPTION))
                                .Code = DataReader.GetString(OrdinalfMTCODE)
                                .Summ = DataReader.GetDecimal(OrdinalfCOSTSUMM).RoundAs(2)
                                ' Units marked fractional keep four decimals of quantity; other
                                ' units are rounded to whole numbers.
                                If DataReader.GetBoolean(OrdinalfFRACTION) Then
                                    .Quantity = DataReader.GetDecimal(OrdinalfQTY).RoundAs(4)
                                Else
                                    .Quantity = DataReader.GetDecimal(OrdinalfQTY).RoundAs(0)
                                End If
                                ' Price is derived rather than read, e.g. Summ 150.00 over
                                ' Quantity 4 gives 37.5. A zero quantity leaves Price at its
                                ' default, which avoids division by zero.
                                If .Quantity <> 0 Then
                                    .Price = (.Summ / .Quantity).RoundAs(4)
                                End If
                                .UnitBrief = DataReader.GetString(OrdinalfBRIEF)
                                ' A NULL party date leaves ExploitDate unset.
                                If Not DataReader.IsDBNull(OrdinalfDATE) Then
                                    .ExploitDate = DataReader.GetDateTime(OrdinalfDATE).FormatDDMMYY
                                End If
                            End With

                            UnCompressedList.Add(NewRow)

                        End While

                    End With

                    End Using

                End Using

            Else

                ' With no selected parties, every document row is added without price or sum.
                If Doc.QWExpDocSelectedPartiesList.Count = 0 Then

                    For Each QWRow In Doc.QWList
                        AddRowToList(QWRow, BOS)
                    Next

                Else

                    For Each QWRow In Doc.QWList
                        ' Only parties tied to this grid row that have a positive ExpQty count.
                        ' The query is deferred, so it is evaluated by both Count and the For
                        ' Each.
                        Dim SelectedParties = From SP In Doc.QWExpDocSelectedPartiesList
                                               Where SP.GridRow = QWRow.RowID AndAlso SP.ExpQty > 0
                        ' A row with no qualifying party still prints, in the same zero-price form
                        ' as above.
                        If SelectedParties.Count = 0 Then
                            AddRowToList(QWRow, BOS)
                        Else
                            For Each SP In SelectedParties

                                NewRow = New InnerOffGridRow
                                With NewRow
                                    .MTID = QWRow.MTID
                                    .RowID = QWRow.RowID
                                    .Name = QWRow.MTName

                                    Dim MTRow As Directories.MaterialsCacheRow = BOS.Cache.Materials.GetMaterialByID(.MTID, True)
                                    If MTRow IsNot Nothing Then
                                        .FullName = If(String.IsNullOrWhiteSpace(MTRow.FullCaption), MTRow.Caption, MTRow.FullCaption)
                                    End If

                                    .Code = QWRow.MTCode
                                    .UnitBrief = QWRow.UnitBrief

                                    ' Each qualifying party becomes its own row, taking quantity,
                                    ' cost, sum and income date from the party.
                                    .Quantity = SP.ExpQty
                                    .Price = SP.Cost
                                    .Summ = SP.ExpSumma
                                    .ExploitDate = SP.IncomeDate.FormatDDMMYY

                                End With
                                UnCompressedList.Add(NewRow)

                            Next

                        End If

                    Next

                End If

            End If

            ' Compact merges rows that share material, price and exploit date before they are
            ' bound to the grid.
            For Each Row As QWOffGridRow In Compact(UnCompressedList)
                QWList.Add(Row)
            Next

            ' Totals come from the compacted rows; compaction keeps the summed quantity and sum,
            ' so the totals match the uncompressed rows.
            TotalSumm = QWList.Sum(Function(row) row.Summ).RoundAs(2)
            TotalQty = QWList.Sum(Function(row) row.Quantity).RoundAs(4)
        End With

    End Sub
    ''' <summary>
    ''' Adds one row for a document line that has no party cost data. Price and Summ are zero and
    ''' ExploitDate is empty, so lines of the same material merge in Compact.
    ''' </summary>
    Private Sub AddRowToList(Row As QWOff.QWOffSpecificationRow, ByVal BOS As BusinessObjectsServer)
        Dim NewRow As InnerOffGridRow
        Dim MTRow As QuataVik.Accountant.BusinessObjects.Directories.MaterialsCacheRow = Nothing
        NewRow = New InnerOffGridRow
        With NewRow
            .MTID = Row.MTID
            .RowID = Row.RowID

            MTRow = BOS.Cache.Materials.GetMaterialByID(.MTID, True)
            If MTRow IsNot Nothing Then
                ' The full caption comes from the materials cache; when the material is not found,
                ' FullName is left as it is.
                .FullName = If(String.IsNullOrWhiteSpace(MTRow.FullCaption), MTRow.Caption, MTRow.FullCaption)
            End If

            .Name = Row.MTName
            .Code = Row.MTCode
            .Quantity = Row.Quantity
            .UnitBrief = Row.UnitBrief
            .Price = 0
            .Summ = 0
            .ExploitDate = String.Empty
        End With
        UnCompressedList.Add(NewRow)
    End Sub
    ''' <summary>
    ''' Merges rows into one printed row per distinct (MTID, Price, ExploitDate), summing Quantity
    ''' and Summ and numbering the results from 1. An empty or Nothing input gives an empty list.
    ''' </summary>
    Private Function Compact(ListToCompact As List(Of InnerOffGridRow)) As List(Of QWOffGridRow)
        Dim Result As New List(Of QWOffGridRow)

        If IsNothing(ListToCompact) OrElse ListToCompact.Count <= 0 Then
            Return Result
        End If


        Dim RowNUmber As Integer = 1

        ' Groups appear in the order their keys are first met. E.g. rows (MTID 5, price 100, date
        ' d) with quantities 2 and 3 and sums 200 and 300 become one row with quantity 5 and sum
        ' 500.
        Dim CompressedList = From Row In ListToCompact
                             Order By Row.RowNumber
                             Group By ItemID = Row.MTID, Price = Row.Price, ExploitDate = Row.ExploitDate Into GroupRow = Group
        Dim CompressedRow As QWOffGridRow
        Dim RowQty As Decimal

        For Each CompressedItem In CompressedList
            CompressedRow = New QWOffGridRow()
            RowQty = 0
            Dim RowSumm As Decimal = 0
            For Each ListRow In CompressedItem.GroupRow

                With CompressedRow

                    ' Descriptive fields are copied while the running totals are still zero, which
                    ' is the first row and also any later row that follows zero-valued rows.
                    If RowQty + RowSumm = 0 Then
                        .RowNumber = CompressedRow.RowNumber
                        .Code = ListRow.Code
                        .FullName = ListRow.FullName
                        .Name = ListRow.Name
                        .Price = ListRow.Price
                        .UnitBrief = ListRow.UnitBrief
                        .Quantity = ListRow.Quantity
                        .Summ = ListRow.Summ
                        .ExploitDate = CompressedItem.ExploitDate
                    End If

                    RowQty += ListRow.Quantity
                    RowSumm += ListRow.Summ

                End With

            Next

            ' The copied per-row quantity and sum are replaced by the group totals.
            CompressedRow.Quantity = RowQty
            CompressedRow.Summ = RowSumm

            ' The sequential number replaces any number copied from the source rows.
            CompressedRow.RowNumber = RowNUmber
            Result.Add(CompressedRow)
            RowNUmber += 1

        Next

        Return Result

    End Function

End Class

''' <summary>
''' Print model for a ReceivedService document; the base EntriesPrint constructor runs first, and
''' this class then adds supplier and analytic data.
''' </summary>
Public Class ReceivedServicePrint
    Inherits EntriesPrint
    Implements IAnalyticable

    Public Property Supplier As SupplierInfo

    Public Property AnalyticGroup1Code As String = String.Empty Implements IAnalyticable.AnalyticGroup1Code
    Public Property AnalyticGroup1Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup1Caption
    Public Property AnalyticGroup2Code As String = String.Empty Implements IAnalyticable.AnalyticGroup2Code
    Public Property AnalyticGroup2Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup2Caption

    Public Sub New(Doc As Document, BOS As BusinessObjectsServer)

        MyBase.New(Doc, BOS)

        Supplier = New SupplierInfo

        ' CType throws InvalidCastException if Doc is not a ReceivedService.
        With CType(Doc, ReceivedService)

            If Not String.IsNullOrWhiteSpace(.PartnerCode) Then

                Dim PartnerRow As Directories.PartnersCacheRow = Nothing
                ' A PartnerID of -1 means the partner is found by code; the lookup only runs when
                ' PartnerCode is not blank.
                If .PartnerID = -1 Then
                    PartnerRow = BOS.Cache.Partners.GetPartnerByCode(.PartnerCode, True)
                Else
                    PartnerRow = BOS.Cache.Partners.GetPartnerByID(.PartnerID, True)
                End If
                If PartnerRow IsNot Nothing Then
                    ' Full name falls back to the short caption; when the partner is not found,
                    ' FullName and PhoneNumber keep their SupplierInfo defaults.
                    Supplier.FullName = If(String.IsNullOrWhiteSpace(PartnerRow.FullCaption), PartnerRow.Caption, PartnerRow.FullCaption)
                    Supplier.PhoneNumber = PartnerRow.Phone
                End If

            End If

            Me.AnalyticGroup1Code = .AnalyticGroup1
            Me.AnalyticGroup2Code = .AnalyticGroup2
            Me.AnalyticGroup1Caption = Utils.GetAnalyticCaptionByCode(BOS, .AnalyticGroup1, True)
            Me.AnalyticGroup2Caption = Utils.GetAnalyticCaptionByCode(BOS, .AnalyticGroup2, False)
            ' Name, code and synthetic account come from the document whether or not the partner
            ' lookup succeeded.
            Supplier.Name = .PartnerName
            Supplier.Code = .PartnerCode
            Supplier.SyntAcc = .PartnerSyntAcc

        End With

    End Sub

End Class
