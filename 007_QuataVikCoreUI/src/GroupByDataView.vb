' Builds a read-only summary view from the rows currently visible in another grid panel, with one
' row per distinct combination of the GroupBy column values. The constructor first adds display
' and schema columns for each requested aggregate in CreateSchemaColumns. CalcGroupedValues then
' walks the source grid's visible data rows, numbers each distinct group key through
' CalculateDetailsId and records which row handles belong to it. GetGroupRows then builds one
' ExtendableRow per group into Rows, the same list instance later handed to
' GroupByColumnsDataProvider. Aggregates are read live from the source grid by row handle, so the
' source panel must still hold those rows while the constructor runs.
Imports QuataVik.Core
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Docking
Imports QuataVik.Core.MetaData
Public Class GroupByDataView
    Inherits DataView(Of ExtendableRow, BusinessObjectsServerBase)
    Dim UserRepDef As Core.MetaData.UserReportDefinition
    Private mIsDialogSupported As Boolean
    Dim MyBos As BusinessObjectsServerBase
    Dim Dvp As DataViewPanel
    ''' <summary>
    ''' One entry per source column, with flags choosing which of the GBY/SUM/AVG/MAX/MIN columns to
    ''' produce; its order fixes both the column order and the nesting order of the group keys.
    ''' </summary>
    Dim GroupingInfo As ComponentModel.BindingList(Of GroupingColumn)
    Dim WithQty As Boolean
    ''' <summary>
    ''' Holds the aggregated columns alongside the view's Columns; each schema column name must
    ''' match its display column because GetGroupRows dispatches on the name prefix.
    ''' </summary>
    Dim Schema As New Core.MetaData.ExtendableRowSchema(GetType(ExtendableRow))

    ''' <summary>
    ''' One built row per group, in the order groups are first met; this exact list is passed to the
    ''' data provider.
    ''' </summary>
    Dim Rows As List(Of ExtendableRow)
    ''' <summary>
    ''' Maps a group id to the source row handles in that group; the list sizes become the
    ''' _GroupQuantity values.
    ''' </summary>
    Dim DetailsRows As Dictionary(Of Integer, List(Of Integer))
    ''' <summary>
    ''' Maps a group key tuple to its group id; tuples compare by value, so rows with equal cell
    ''' values share one id.
    ''' </summary>
    Dim GroupKeys As New Dictionary(Of Object, Integer)

    Public Sub New(SourceDVP As DataViewPanel, bos As BusinessObjectsServerBase, ColGroupingInfo As ComponentModel.BindingList(Of GroupingColumn), ShowQty As Boolean)
        Dvp = SourceDVP
        GroupingInfo = ColGroupingInfo
        WithQty = ShowQty
        CreateSchemaColumns()
        MyBos = bos

        DetailsRows = New Dictionary(Of Integer, List(Of Integer))
        Rows = New List(Of ExtendableRow)
        ' Needs Schema already populated by CreateSchemaColumns, because GetGroupRows fills each
        ' row by iterating Schema.Columns; it also writes into the two collections allocated just
        ' above.
        CalcGroupedValues

        DataProvider = New GroupByColumnsDataProvider(bos, Schema, Rows)
    End Sub

    ''' <summary>
    ''' For each grouping column, the loop over 0 to 4 emits up to five derived columns in the fixed
    ''' order GBY_, SUM_, AVG_, MAX_, MIN_. Each is added to the view's Columns and, under the
    ''' identical name, to Schema. For example, Price with CalcSum and CalcMax set yields SUM_Price
    ''' and then MAX_Price.
    ''' </summary>
    Private Sub CreateSchemaColumns()
        For Each colInfo In GroupingInfo
            ' The matching source column supplies visibility, so a column hidden in the source
            ' grid stays hidden in the summary.
            Dim col As MyGridColumn = Dvp.Grid.Columns(colInfo.Name)
            Dim e_col As CalculatedColumn
            For i = 0 To 4
                Select Case (i)
                    Case 0
                        If colInfo.GroupBy Then
                            ' Source is set to the column's own name, so the view reads the value
                            ' stored under that name in each ExtendableRow.
                            With Columns.AddDynamic("GBY_" & colInfo.Name, colInfo.Caption, colInfo.Name, colInfo.TypeGroup)
                                .Visible = col.Visible
                                .Source = .Name

                                e_col = New CalculatedColumn
                                e_col.Name = "GBY_" & colInfo.Name
                                e_col.Caption = colInfo.Caption
                                e_col.Type = CalcColTypeByDataColType(colInfo.TypeGroup)
                                Schema.AddAggregatedColumn(e_col)
                            End With
                        End If
                    Case 1
                        If colInfo.CalcSum Then
                            With Columns.AddDynamic("SUM_" & colInfo.Name, "(SUM)" & colInfo.Caption, colInfo.Name, colInfo.TypeGroup)
                                .Visible = col.Visible

                                .Source = .Name
                                .Type = colInfo.TypeGroup
                                ' SUM and AVG always get a footer total; MAX and MIN below get one
                                ' only for Decimal and Integer, since their values may be dates or
                                ' strings.
                                .FooterSum = True

                                e_col = New CalculatedColumn
                                e_col.Name = "SUM_" & colInfo.Name
                                e_col.Caption = colInfo.Caption
                                e_col.Type = CalcColTypeByDataColType(colInfo.TypeGroup)
                                Schema.AddAggregatedColumn(e_col)
                            End With
                        End If
                    Case 2
                        If colInfo.CalcAvg Then
                            With Columns.AddDynamic("AVG_" & colInfo.Name, "(AVG)" & colInfo.Caption, colInfo.Name, colInfo.TypeGroup)
                                .Visible = col.Visible
                                .Source = .Name
                                .Type = colInfo.TypeGroup
                                .FooterSum = True

                                e_col = New CalculatedColumn
                                e_col.Name = "AVG_" & colInfo.Name
                                e_col.Caption = colInfo.Caption
                                e_col.Type = CalcColTypeByDataColType(colInfo.TypeGroup)
                                Schema.AddAggregatedColumn(e_col)
                            End With
                        End If
                    Case 3
                        If colInfo.CalcMax Then
                            With Columns.AddDynamic("MAX_" & colInfo.Name, "(MAX)" & colInfo.Caption, colInfo.Name, colInfo.TypeGroup)
                                .Source = .Name
                                .Visible = col.Visible
                                .Type = colInfo.TypeGroup
                                If colInfo.TypeGroup = DataColumnType.Decimal OrElse colInfo.TypeGroup = DataColumnType.Integer Then .FooterSum = True
                            End With
                            e_col = New CalculatedColumn
                            e_col.Name = "MAX_" & colInfo.Name
                            e_col.Caption = colInfo.Caption
                            e_col.Type = CalcColTypeByDataColType(colInfo.TypeGroup)
                            Schema.AddAggregatedColumn(e_col)
                        End If
                    Case 4
                        If colInfo.CalcMin Then
                            With Columns.AddDynamic("MIN_" & colInfo.Name, "(MIN)" & colInfo.Caption, colInfo.Name, colInfo.TypeGroup)
                                .Source = .Name
                                .Visible = col.Visible
                                .Type = colInfo.TypeGroup
                                If colInfo.TypeGroup = DataColumnType.Decimal OrElse colInfo.TypeGroup = DataColumnType.Integer Then .FooterSum = True
                            End With
                            e_col = New CalculatedColumn
                            e_col.Name = "MIN_" & colInfo.Name
                            e_col.Caption = colInfo.Caption
                            e_col.Type = CalcColTypeByDataColType(colInfo.TypeGroup)
                            Schema.AddAggregatedColumn(e_col)
                        End If
                End Select
            Next
        Next
        ' The group size column is appended last and is always visible; GetGroupRows fills it from
        ' DetailsRows.
        If WithQty Then
            With Columns.AddDynamic("_GroupQuantity", Resources.Quantity, "_GroupQuantity", DataColumnType.Integer)
                .Visible = True
                .Source = .Name
                .FooterSum = True
                Dim e_col = New CalculatedColumn
                e_col.Caption = Resources.Quantity
                e_col.Type = ColumnType.Integer
                e_col.Name = "_GroupQuantity"
                Schema.AddAggregatedColumn(e_col)
            End With
        End If
    End Sub

    Private Sub CalcGroupedValues()
        Dim RecordsByDetails As Dictionary(Of Integer, Integer)
        Dim AllRowHandles As New List(Of Object)
        RecordsByDetails = New Dictionary(Of Integer, Integer)
        ' Only rows with a visible index are visited, so rows filtered out of the source grid take
        ' no part in any group.
        For rw As Integer = 0 To Dvp.Grid.VisibleRowCount - 1
            Dim rh As Integer = Dvp.Grid.GetRowHandleByVisibleIndex(rw)
            ' Negative handles, which the grid uses for group rows, are skipped so that only data
            ' rows are counted.
            If rh >= 0 Then
                AllRowHandles.Add(rh)
                ' Rows with identical GroupBy values get the same detailsid, so DetailsRows
                ' collects every handle of a group under one key.
                Dim detailsid As Integer = CalculateDetailsId(rh)
                RecordsByDetails.Add(rh, detailsid)
                If Not DetailsRows.ContainsKey(detailsid) Then DetailsRows.Add(detailsid, New List(Of Integer))
                DetailsRows(detailsid).Add(rh)
            End If
        Next
        ' GroupBy partitions the handles by group id in first-seen order, but Select is lazy, so
        ' calling Count is what actually runs GetGroupRows for each group and fills Rows. For
        ' example, handles 0, 1 and 2 with ids 1, 2 and 1 give the groups {0,2} and {1}, so two
        ' rows are added.
        Dim s As String = CStr(AllRowHandles.GroupBy(Function(handle) RecordsByDetails(CInt(handle))).Select(Function(group) GetGroupRows(group)).Count)
    End Sub
    ''' <summary>
    ''' Any DataColumnType other than Date, String, Decimal and Integer falls back to
    ''' ColumnType.String.
    ''' </summary>
    Private Function CalcColTypeByDataColType(typeGroup As DataColumnType) As ColumnType
        Select Case typeGroup
            Case DataColumnType.Date : Return ColumnType.Date
            Case DataColumnType.String : Return ColumnType.String
            Case DataColumnType.Decimal : Return ColumnType.Decimal
            Case DataColumnType.Integer : Return ColumnType.Integer
            Case Else : Return ColumnType.String
        End Select
    End Function
    '------------------Gets rows grouped by Columns
    Private Function GetGroupRows(r As System.Linq.IGrouping(Of Integer, Object)) As ExtendableRow
        ' Group r has the group id as its Key and source row handles as its elements; the built
        ' row is added to Rows and Nothing is returned, so the caller depends on that side effect.
        Dim Row = New ExtendableRow(Schema)
        For Each col In Schema.Columns.Values
            If col.Name = "_GroupQuantity" Then
                If (DetailsRows.ContainsKey(r.Key)) Then
                    ' This is the number of handles recorded for this id in CalcGroupedValues,
                    ' which is the number of source rows in the group.
                    Row.Item("_GroupQuantity") = DetailsRows(r.Key).Count
                Else
                    Row.Item("_GroupQuantity") = 0

                End If
                Continue For
            End If
            If col.Name = "DetailsID" Then
                'only for internal use!
                Row.Item("DetailsID") = r.Key
                Continue For
            End If
            If col.Name = "Selected" Then
                'only for internal use!
                Row.Item("Selected") = False
                Continue For
            End If
            If col.Name = "Details" Then
                'only for internal use!
                Continue For
            End If
            ' Mid(name, 5) drops the four-character prefix, so GBY_Price reads source column
            ' Price. GBY_ values are taken from the group's first row, since every row in the
            ' group shares them.
            If col.Name.StartsWith("GBY_") Then
                Row.Item(col.Name) = Dvp.Grid.GetCellValue(CInt(r(0)), Mid(col.Name, 5))
            ElseIf col.Name.StartsWith("SUM_") Then
                ' SUM and AVG convert each cell with CDec, so their cell values must convert to
                ' Decimal; cells of 2, 3 and 7 give a SUM of 12 and an AVG of 4.
                Row.Item(col.Name) = Aggregate a In r Into Sum(CDec(Dvp.Grid.GetCellValue(a, Mid(col.Name, 5))))
            ElseIf col.Name.StartsWith("AVG_") Then
                Row.Item(col.Name) = (Aggregate a In r Into Average(CDec(Dvp.Grid.GetCellValue(a, Mid(col.Name, 5))))).RoundAs(4)
            ElseIf col.Name.StartsWith("MAX_") Then
                ' MAX and MIN compare the raw cell values without conversion, so they also work on
                ' date and string columns.
                Row.Item(col.Name) = r.Select(Function(a) Dvp.Grid.GetCellValue(a, Mid(col.Name, 5))).Max()
            ElseIf col.Name.StartsWith("MIN_") Then
                Row.Item(col.Name) = r.Select(Function(a) Dvp.Grid.GetCellValue(a, Mid(col.Name, 5))).Min()
            End If
        Next
        Rows.Add(Row)

        Return Nothing
    End Function

    ''' <summary>
    ''' The key is a number assigned to each distinct nested tuple of the GroupBy cell values in
    ''' GroupingInfo order. With GroupBy columns A and B the tuple is Tuple.Create(Tuple.Create(1, a), b),
    ''' so rows with equal values get the same key.
    ''' </summary>
    Private Function CalculateDetailsId(rowhandle As Integer) As Integer
        ' Starting from the boxed value 1, each GroupBy column wraps the key one level deeper;
        ' with no GroupBy columns the key stays 1 and every row falls into group 1.
        Dim res As Object = 1
        For i = 0 To GroupingInfo.Count - 1
            If GroupingInfo(i).GroupBy Then
                Dim tmpCol As GridColumn = Dvp.Grid.Columns(GroupingInfo(i).Name)
                If IsNothing(res) Then res = (Tuple.Create(Dvp.Grid.GetCellValue(rowhandle, tmpCol.Name)))
                res = Tuple.Create(res, Dvp.Grid.GetCellValue(rowhandle, tmpCol.Name))
            End If
        Next
        Dim id As Integer
        ' A new key gets the next number, so the first distinct combination is 1, the second is 2,
        ' and so on; GroupKeys keeps these for the life of the instance.
        If Not GroupKeys.TryGetValue(res, id) Then
            id = GroupKeys.Count + 1
            GroupKeys.Add(res, id)
        End If
        Return id
    End Function

    Public Overrides Function Caption() As String
        Return Dvp.Caption.ToString
    End Function

    Public Overrides ReadOnly Property Name As String
        Get
            ' The GRP suffix keeps this view's name distinct from the source view's name.
            Return Dvp.IdvName & "GRP"
        End Get
    End Property

    ''' <summary>
    ''' Always False; together with the Allow properties below, this makes the summary read-only,
    ''' with no dialog, add, edit, view or delete.
    ''' </summary>
    Public Overrides ReadOnly Property DialogSupported As Boolean
        Get
            mIsDialogSupported = False
            Return mIsDialogSupported
        End Get
    End Property

    Public Overrides ReadOnly Property AllowAdd As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property AllowEdit As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property AllowView As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property AllowDelete As Boolean
        Get
            Return False
        End Get
    End Property
    Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)

        Try
            ' Turns sorting off on every column of the panel; any exception is swallowed so that
            ' loading continues.
            For Each c In dvp.Grid.Columns
                c.AllowSorting = DevExpress.Utils.DefaultBoolean.False
            Next
        Catch ex As Exception

        End Try
    End Sub
End Class
